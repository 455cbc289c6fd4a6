' Holds SMTP mail settings and the service's connection entries as plain properties for editing in
' a property grid. Each SMTP property carries a grid category, a description and a default, plus a
' ConfigEntryAttribute naming its stored entry. The Load overloads hand this class to
' ConfigBase.LoadConfig, using either a connection string or a SqlConnection. SettingsEntry pairs
' a display name with two connection strings, each edited through UIConnectionStringEditor.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Drawing.Design

''' <summary>
''' Each DefaultValue attribute repeats its field's initializer. A property grid treats a value
''' equal to it as the default and restores it on Reset, so the two must change together.
''' </summary>
Public Class ConfigContainerSmtp
    Inherits ConfigBase

    ''' <summary>
    ''' The description names the enum's values as literal text, so it does not follow changes to
    ''' the enum by itself.
    ''' </summary>
    Private _SMTPAuthMethod As Valtatia.OAuth2.Smtp.SmtpAuthMethod = Valtatia.OAuth2.Smtp.SmtpAuthMethod.Plain
    <Category("SMTP Settings")>
    <Description("(Enum) The authentication method to use for sending e-mails (""NoAuth"", ""Plain"", ""MSOAuth2"", ""MSGraphAPI"", ""GoogleOAuth2"")")>
    <DefaultValue(GetType(Valtatia.OAuth2.Smtp.SmtpAuthMethod), "Plain")>
    <ConfigEntryAttribute("SMTPAuthMethod")>
    Public Property SMTPAuthMethod() As Valtatia.OAuth2.Smtp.SmtpAuthMethod
        Get
            Return _SMTPAuthMethod
        End Get
        Set(ByVal value As Valtatia.OAuth2.Smtp.SmtpAuthMethod)
            _SMTPAuthMethod = value
        End Set
    End Property

    Private _SMTPServer As String = String.Empty
    <Category("SMTP Settings")>
    <Description("(String) The SMTP server to use for sending e-mails")>
    <DefaultValue("")>
    <ConfigEntryAttribute("SMTPServer")>
    Public Property SMTPServer() As String
        Get
            Return _SMTPServer
        End Get
        Set(ByVal value As String)
            _SMTPServer = value
        End Set
    End Property

    ''' <summary>
    ''' 587 is the standard SMTP submission port, which pairs with the StartTLS default below.
    ''' </summary>
    Private _SMTPPort As Integer = 587
    <Category("SMTP Settings")>
    <Description("(Integer) The SMTP port to use for sending e-mails")>
    <DefaultValue(587)>
    <ConfigEntryAttribute("SMTPPort")>
    Public Property SMTPPort() As Integer
        Get
            Return _SMTPPort
        End Get
        Set(ByVal value As Integer)
            _SMTPPort = value
        End Set
    End Property

    Private _SMTPEncryptionMethod As Valtatia.OAuth2.Smtp.EncryptionMethod = Valtatia.OAuth2.Smtp.EncryptionMethod.StartTLS
    <Category("SMTP Settings")>
    <Description("(Enum) The encryption process to use when sending emails")>
    <DefaultValue(GetType(Valtatia.OAuth2.Smtp.EncryptionMethod), "StartTLS")>
    <ConfigEntryAttribute("SMTPEncryptionMethod")>
    Public Property SMTPEncryptionMethod() As Valtatia.OAuth2.Smtp.EncryptionMethod
        Get
            Return _SMTPEncryptionMethod
        End Get
        Set(ByVal value As Valtatia.OAuth2.Smtp.EncryptionMethod)
            _SMTPEncryptionMethod = value
        End Set
    End Property

    Private _SMTPUser As String = String.Empty
    <Category("SMTP Settings")>
    <Description("(String) The SMTP username to use for sending e-mails")>
    <DefaultValue("")>
    <ConfigEntryAttribute("SMTPUser")>
    Public Property SMTPUser() As String
        Get
            Return _SMTPUser
        End Get
        Set(ByVal value As String)
            _SMTPUser = value
        End Set
    End Property

    Private _SMTPPassword As String = String.Empty
    <Category("SMTP Settings")>
    <Description("(String) The SMTP password to use for sending e-mails")>
    <DefaultValue("")>
    <ConfigEntryAttribute("SMTPPassword")>
    Public Property SMTPPassword() As String
        Get
            Return _SMTPPassword
        End Get
        Set(ByVal value As String)
            _SMTPPassword = value
        End Set
    End Property

    Private _SMTPEmailFrom As String = String.Empty
    <Category("SMTP Settings")>
    <Description("(String) The ""From"" e-mail address to use when sending e-mails")>
    <DefaultValue("")>
    <ConfigEntryAttribute("SMTPEmailFrom")>
    Public Property SMTPEmailFrom() As String
        Get
            Return _SMTPEmailFrom
        End Get
        Set(ByVal value As String)
            _SMTPEmailFrom = value
        End Set
    End Property

    Private _SMTPEmailTo As String = String.Empty
    <Category("SMTP Settings")>
    <Description("(String) The default recipient for receiving error logs")>
    <DefaultValue("")>
    <ConfigEntryAttribute("SMTPEmailTo")>
    Public Property SMTPEmailTo() As String
        Get
            Return _SMTPEmailTo
        End Get
        Set(ByVal value As String)
            _SMTPEmailTo = value
        End Set
    End Property

    Private _SMTPBypassSslErrors As Boolean = False
    <Category("SMTP Settings")>
    <Description("(Boolean) When True, SSL errors encountered when sending emails will be ignored. WARNING: Enabling this leaves the system open to hackers!")>
    <DefaultValue(False)>
    <ConfigEntryAttribute("SMTPBypassSslErrors")>
    Public Property SMTPBypassSslErrors() As Boolean
        Get
            Return _SMTPBypassSslErrors
        End Get
        Set(ByVal value As Boolean)
            _SMTPBypassSslErrors = value
        End Set
    End Property

    ''' <summary>
    ''' Both overloads pass straight through to ConfigBase.LoadConfig with this class as the type
    ''' argument. They differ only in whether a connection string or a SqlConnection is given.
    ''' </summary>
    Public Shared Function Load(ByVal pcsConnectionString As String) As ConfigContainerSmtp
        Return ConfigBase.LoadConfig(Of ConfigContainerSmtp)(pcsConnectionString)
    End Function

    Public Shared Function Load(ByVal pcsConnection As SqlConnection) As ConfigContainerSmtp
        Return ConfigBase.LoadConfig(Of ConfigContainerSmtp)(pcsConnection)
    End Function

End Class

''' <summary>
''' Holds one entry name, fixed at construction and read-only afterwards. Every use above passes the
''' same text as the property's own name.
''' </summary>
Public Class ConfigEntryAttribute
    Inherits Attribute

    Private _ConfigName As String
    Public ReadOnly Property ConfigName As String
        Get
            Return _ConfigName
        End Get
    End Property

    Public Sub New(ByVal strConfigName As String)
        _ConfigName = strConfigName
    End Sub
End Class

''' <summary>
''' Represents a connection entry for the service.
''' </summary>
Public Class SettingsEntry
    ''' <summary>
    ''' A new entry starts with a visible label and empty connection strings.
    ''' </summary>
    Private _Name As String = "New connection"
    Private _SQLConnectionPCS As String = String.Empty
    Private _SQLConnectionSMS As String = String.Empty

    <Description("The display name for this connection.")>
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    ''' <summary>
    ''' The Editor attribute makes a property grid open UIConnectionStringEditor for this value
    ''' instead of plain text editing.
    ''' </summary>
    <Description("Connection string used to connect to the Plant Control System database.")>
    <Editor(GetType(UIConnectionStringEditor), GetType(UITypeEditor))>
    Public Overridable Property SQLConnectionPCS() As String
        Get
            Return _SQLConnectionPCS
        End Get
        Set(ByVal value As String)
            _SQLConnectionPCS = value
        End Set
    End Property

    ''' <summary>
    ''' Edited the same way as SQLConnectionPCS, but not Overridable, so a derived class cannot
    ''' replace it.
    ''' </summary>
    <Description("Connection string used to connect to the Sales Management System database.")>
    <Editor(GetType(UIConnectionStringEditor), GetType(UITypeEditor))>
    Public Property SQLConnectionSMS() As String
        Get
            Return _SQLConnectionSMS
        End Get
        Set(ByVal value As String)
            _SQLConnectionSMS = value
        End Set
    End Property

End Class
