''' <summary>
''' Start-up window that shows usage text and runs one conversion per button press. Each press
''' builds a fresh logger, pair parser and clsXrdOutput over the working directory captured at load.
''' It then lets the user pick a resource file, parses it, writes the XML beside it and shows the
''' logger's message in the text box.
''' </summary>
Public Class frmMain

    Private m_sPath As String
    Private sText As String

    <STAThread()> Public Shared Sub Main()
        System.Windows.Forms.Application.Run(New frmMain())
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Captured once at load, so the rule file is always looked up in the working directory as
        ' it was then, even if the file dialog later changes it.
        m_sPath = CurDir()
        ' Usage and notice text, shown until a conversion runs.
        sText = _
             "This application comes with no warranty what so ever. It tries to convert old style PilRC resource files to the new XRD format. While doing this it will ignore some (or rather a lot of) elements " & _
             "from the input file. No significant amount of testing of the resulting files have been made. Later versions of this application hopes to add support for more elements, see www.valbefen.example for more information."
        sText = sText & vbCrLf & vbCrLf
        sText = sText & "To convert a file press the <open file> button below and navigate to an rcp file. The name of the resulting file will be the same as the original file but with <.xrd> attached to the end."
        sText = sText & vbCrLf & vbCrLf
        sText = sText & "If this program saves you a lot of work, think of all the hours that I have put into it and send a gift via Paypal to:"
        sText = sText & vbCrLf & vbCrLf
        sText = sText & "palm@valbefen.example"
        TextBox1.Text = sText
    End Sub


    Private Sub cmdXRD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdXRD.Click
        Dim Log As New clsLogger
        Dim pp As New clsPairParser(m_sPath)
        ' Building the output reads xrdmodel.ini, so a missing rule file raises here, before the
        ' dialog appears.
        Dim ExpO As New clsXrdOutput(pp, m_sPath)

        dlgOpen.Filter = "Resource files (*.rcp)|*.rcp|All files|*.*"
        dlgOpen.CheckPathExists = True
        ' Nothing is converted when the dialog is cancelled.
        If dlgOpen.ShowDialog() <> DialogResult.OK Then Exit Sub
        TextBox1.Text = "Running..."

        Log.LogMessage("Please note that some elements from the input file might be ignored.")

        ' The input has to be parsed before StartOutput, which takes every value from this parser.
        pp.ParseFile(dlgOpen.FileName)

        ' The output name appends .xrd to the full input name, so form.rcp becomes form.rcp.xrd.
        ExpO.StartOutput(dlgOpen.FileName & ".xrd")

        TextBox1.Text = Log.GetMessage()
    End Sub


End Class
