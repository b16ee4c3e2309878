Public Class HTABuilder
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents txtResult As System.Web.UI.WebControls.TextBox

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Returns the full HTA markup as one string, with script, form and object URLs pointing back
    ''' at this site.
    ''' </summary>
    Private Function BuildHTA() As String

        Dim cr, tab As String
        Dim sr, appName, server, appPath, appUrl As String
        ' Lines are separated by CR only, with no LF.
        cr = vbCr
        tab = vbTab

        server = Request.ServerVariables("SERVER_NAME")
        appPath = Request.ApplicationPath
        appUrl = "http://" & server & IIf(Request.ServerVariables("SERVER_PORT") = "80", "", ":" & Request.ServerVariables("SERVER_PORT")) & appPath

        sr = "<html>" & cr

        sr = sr & tab & "<head>" & cr
        sr = sr & tab & tab & "<HTA:APPLICATION " & cr
        sr = sr & tab & tab & tab & "ID='ValdeNor'" & cr
        sr = sr & tab & tab & tab & "APPLICATIONNAME='IT Walker'" & cr
        sr = sr & tab & tab & tab & "CAPTION='yes'" & cr
        sr = sr & tab & tab & tab & "SHOWINTASKBAR='no'" & cr
        sr = sr & tab & tab & tab & "SINGLEINSTANCE='yes'" & cr
        sr = sr & tab & tab & tab & "SYSMENU='no'" & cr
        sr = sr & tab & tab & tab & "NAVIGABLE='yes'" & cr
        sr = sr & tab & tab & tab & "WINDOWSTATE='minimize'" & cr
        sr = sr & tab & tab & "/>" & cr
        sr = sr & tab & tab & "<script type='text/javascript' src='" & appUrl & "/scanner/j.js'></script>" & cr

        sr = sr & tab & tab & "<script language='javascript'>" & cr
        sr = sr & tab & tab & tab & "function init(){" & cr
        sr = sr & tab & tab & tab & tab & "scannerInit();" & cr
        ' The window closes as soon as scannerInit returns, so any work it leaves unfinished is
        ' cut off.
        sr = sr & tab & tab & tab & tab & "window.close();" & cr
        sr = sr & tab & tab & tab & "}" & cr
        sr = sr & tab & tab & "</script>" & cr

        sr = sr & tab & "</head>" & cr

        ' body

        sr = sr & tab & "<body onload='init()'>" & cr
        sr = sr & tab & tab & "<div id='pMsg' align='center' style='WIDTH:98%; PADDING-TOP:1em; PADDING-BOTTOM:1em; BACKGROUND-COLOR:gainsboro'>" & cr
        sr = sr & tab & tab & tab & "Computer Scan in process. Please wait..." & cr
        sr = sr & tab & tab & "</div>" & cr
        sr = sr & tab & tab & "<form name='frm' method='post' action='" & appUrl & "/scanner/process.aspx'>" & cr
        sr = sr & tab & tab & "</form>" & cr
        ' The browser downloads the CAB only when the installed control is older than this
        ' version, so raise the version whenever the CAB is rebuilt.
        sr = sr & tab & tab & "<OBJECT id='CAM' codeBase='" & appUrl & "/scanner/CAM.CAB#version=1,1,0,0' classid='CLSID:C4400748-72D5-4A23-8C9B-4495A3DC0B27' VIEWASTEXT>" & cr
        sr = sr & tab & tab & "</OBJECT>" & cr
        sr = sr & tab & "</body>" & cr
        sr = sr & "</html>"
        Return (sr)

    End Function

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not Page.IsPostBack Then
            ' The text is built once and kept across postbacks.
            txtResult.Text = BuildHTA()
        End If
    End Sub
End Class
