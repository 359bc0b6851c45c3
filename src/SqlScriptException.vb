' Wraps a SqlException together with the command text that was running when it occurred, and
' reuses the SQL error's message.
Imports System.Data.SqlClient
Public Class SqlScriptException : Inherits Exception
    Private m_commandText As String
    Private m_sqlEx As SqlException
    ''' <summary>
    ''' Only code in this assembly can create it.
    ''' </summary>
    Friend Sub New(ByVal ex As SqlException, ByVal commandText As String)
        MyBase.New(ex.Message)
        m_commandText = commandText
        m_sqlEx = ex
    End Sub

    Public ReadOnly Property CommandText As String
        Get
            Return m_commandText
        End Get
    End Property
    Public ReadOnly Property SQLException As SqlException
        Get
            Return m_sqlEx
        End Get
    End Property

End Class
