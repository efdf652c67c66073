' Holds four strings and two string-keyed dictionaries of objects as read/write properties whose
' setters store values unchanged, without validation.
Option Strict Off
Option Explicit On

Public Class EvreNiaData
    ''' <summary>
    ''' The string fields start as empty strings rather than Nothing, so an unset property reads
    ''' back as "".
    ''' </summary>
    Private mcode_security As String = ""
    Public Property code_security() As String
        Get
            Return mcode_security
        End Get
        Set(ByVal Value As String)
            mcode_security = Value
        End Set
    End Property
    Private mUserName As String = ""
    Public Property UserName() As String
        Get
            Return mUserName
        End Get
        Set(ByVal Value As String)
            mUserName = Value
        End Set
    End Property
    Private mUserPassword As String = ""
    Public Property UserPassword() As String
        Get
            Return mUserPassword
        End Get
        Set(ByVal Value As String)
            mUserPassword = Value
        End Set
    End Property
    Private mstrSQL As String = ""
    Public Property strSQL() As String
        Get
            Return mstrSQL
        End Get
        Set(ByVal Value As String)
            mstrSQL = Value
        End Set
    End Property
    ''' <summary>
    ''' This dictionary has no initializer, so param is Nothing until assigned, and adding entries
    ''' before then throws.
    ''' </summary>
    Private mparam As Dictionary(Of String, Object)
    Public Property param() As Dictionary(Of String, Object)
        Get
            Return mparam
        End Get
        Set(ByVal value As Dictionary(Of String, Object))
            mparam = value
        End Set
    End Property

    ''' <summary>
    ''' This dictionary also stays Nothing until set, and the setter keeps the caller's reference,
    ''' so the caller's later edits show here too.
    ''' </summary>
    Private mparamlist As Dictionary(Of String, Object)
    Public Property paramlist() As Dictionary(Of String, Object)
        Get
            Return mparamlist
        End Get
        Set(ByVal value As Dictionary(Of String, Object))
            mparamlist = value
        End Set
    End Property
End Class
