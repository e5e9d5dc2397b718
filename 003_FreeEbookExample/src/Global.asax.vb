Imports System.Web
Imports System.Web.SessionState

Public Class [Global]
    Inherits System.Web.HttpApplication

#Region " Component Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region

    ''' <summary>
    ''' Runs once per application start, before any page or web method reads these values.
    ''' </summary>
    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application is started
        Dim strConnection As String
        Dim olp As Ralnorix.OneTimeDownload.DatabaseProvider
        Dim strDatabaseProvider As String

        strConnection = System.Configuration.ConfigurationSettings.AppSettings("connectionstring")
        ' Pages and the web method call ToString on these entries, so the connectionstring and
        ' otdbaseurl settings must be present.
        Application.Add("ConnectionString", strConnection)

        Dim strUrl As String
        strUrl = System.Configuration.ConfigurationSettings.AppSettings("otdbaseurl")
        Application.Add("OtdBaseUrl", strUrl)

        'Change the database provider need not recompile the code.
        strDatabaseProvider = System.Configuration.ConfigurationSettings.AppSettings("connectiontype")

        ' The connectiontype setting must be oledb, sql or odbc, spelled as here.
        Select Case strDatabaseProvider
            Case "oledb"
                olp = Ralnorix.OneTimeDownload.DatabaseProvider.OleDb
            Case "sql"
                olp = Ralnorix.OneTimeDownload.DatabaseProvider.SqlClient
            Case "odbc"
                olp = Ralnorix.OneTimeDownload.DatabaseProvider.ODBC
        End Select

        ' Stored as the enum value, so readers cast it back to DatabaseProvider.
        Application.Add("ConnectionType", olp)

        ' This manager is used only for VerifyDB and is then dropped. Pages build their own from
        ' the stored settings.
        With New Ralnorix.OneTimeDownload.LinkManager(strConnection, olp)
            .VerifyDB()
        End With

    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session is started

    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires at the beginning of each request

    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires upon attempting to authenticate the use

    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when an error occurs

    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session ends

    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application ends

    End Sub

End Class
