''' <summary>
''' Fills in the about dialog's title, version, description and support text when it loads, taking
''' the name and version from the application's product metadata, and hands each link label's own
''' text to the shell when that link is clicked.
''' </summary>
Public Class About

    Private Sub About_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Set the title of the form.
        Me.Text = "About " & Application.ProductName
        ' Define version
        Me.lblVersion.Text = "Version: " & Application.ProductVersion
        Me.lblDescription.Text = "V4 TNC is a utility program that Implements a 'virtual TNC' for the V4 sound card protocol. It supports other applications such as V4 Chat that implement keyboard radio clients."
        Me.Label1.Text = "V4 TNC is made possible through the Northwind Relay Society Inc. Your registration of V4 TNC and support for the NRS make programs like V4 TNC possible."
        ' Label1 is enabled at load, so its text shows in the normal enabled style whatever the
        ' designer set.
        Me.Label1.Enabled = True


    End Sub


    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    Private Sub lnkLORDEVIK_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkLORDEVIK.LinkClicked
        ' The label's visible text is passed unchanged to Process.Start, so that text alone
        ' decides what the shell opens.
        System.Diagnostics.Process.Start(lnkLORDEVIK.Text)
    End Sub
    Private Sub lnkWL2K_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkWL2K.LinkClicked

        System.Diagnostics.Process.Start(lnkWL2K.Text)

    End Sub
End Class
