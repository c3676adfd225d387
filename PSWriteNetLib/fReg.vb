Option Strict On
Imports System.Drawing.Printing

''' <summary>
''' Shows a fixed-size trial notice dialog. On load it fills in the notice text and attaches a
''' target to each link label: a website address to one, and a mailto address with a subject line to
''' the other. Clicking either link marks it visited and hands its stored target to Process.Start,
''' which opens it with the system's default handler. Any failure there is caught and shown in a
''' message box instead of escaping the dialog. The Close button only closes the form.
''' </summary>
Public Class fReg

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Each link starts at character 0 and spans Text.Length characters, so the whole label text is
    ''' one clickable link. Its LinkData is the target string that the click handlers read back.
    ''' </summary>
    Private Sub fReg_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        With Me

            'Add Link to My Web Site for Duration of Trial
            .lnkFracturedWebsite.Links.Add(0, .lnkFracturedWebsite.Text.Length, "www.brightline.example")

            'Add using illegal software link
            .lnkIllegal.Links.Add(0, Me.lnkIllegal.Text.Length, "mailto:help@brightline.example?Subject=Report Illegal Software")

            ' Write Content
            .lblInfo.Text = "This software is using an unlicensed trial edition of PSWriteNetLib, a library for creation of device independent PostScript 3 page descriptions. It is not intended for redistribution."
        End With
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub lnkIllegal_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkIllegal.LinkClicked
        'Intialize variable of type string
        Dim selLink As String

        ' The CType to String relies on the LinkData strings added in fReg_Load; the
        ' lnkFracturedWebsite handler follows the same steps.
        Try
            'Set the link visited property for the next processing time
            Me.lnkIllegal.Links.Item(Me.lnkIllegal.Links.IndexOf(e.Link)).Visited = True

            'Set the link accordingly
            selLink = CType(e.Link.LinkData, String)

            'Launch it in the default browser
            System.Diagnostics.Process.Start(selLink)

        Catch err As Exception
            'Report what happened
            MsgBox(err.ToString, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "Link Failure Occured")
        End Try
    End Sub

    Private Sub lnkFracturedWebsite_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkFracturedWebsite.LinkClicked
        'Intialize variable of type string
        Dim selLink As String

        Try
            'Set the link visited property for the next processing time
            Me.lnkFracturedWebsite.Links.Item(Me.lnkFracturedWebsite.Links.IndexOf(e.Link)).Visited = True

            'Set the link accordingly
            selLink = CType(e.Link.LinkData, String)

            'Launch it in the default browser
            System.Diagnostics.Process.Start(selLink)

        Catch err As Exception
            'Report what happened
            MsgBox(err.ToString, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "Link Failure Occured")
        End Try
    End Sub
End Class
