''' <summary>
''' Edits one connection string as text. Callers read Value back only after DialogResult.OK.
''' </summary>
Public Class frmConnectionStringEditor

    Public Property Value As String
        Get
            Return txtConnectionString.Text
        End Get
        Set(value As String)
            txtConnectionString.Text = value
        End Set
    End Property

End Class
