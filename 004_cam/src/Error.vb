Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Data.OleDb
Imports System.Data.SqlClient

''' <summary>
''' Accumulates exception messages as HTML fragments and keeps the stack trace of the exception
''' assigned last.
''' </summary>
Public Class [Error]
  Private mErrMsg As String
  Private mSource As String
  Private mStackTrace As String

  ReadOnly Property ErrMsg() As String
    Get
      Dim strErrMsg As String
      ' When no message has been collected, the local is never assigned, so the property returns
      ' Nothing rather than an empty string.
      If Me.mErrMsg <> "" Then
        strErrMsg = "<strong>There are problems while processing data.</strong>"
        strErrMsg &= "<p>" & Me.mErrMsg
        ' No space is added before "occurred", but each collected message already ends in a <br>.
        strErrMsg &= "occurred at procedure/function '" & Me.mSource & "()'</p>"
      End If

      Return strErrMsg
    End Get
  End Property

  Sub New(Optional ByVal Source As String = "")
    mSource = Source
  End Sub

  WriteOnly Property NullEx() As NullReferenceException
    Set(ByVal Ex As NullReferenceException)
      ' Each setter appends, so assigning several exceptions lists all their messages while
      ' StackTrace keeps only the latest.
      mErrMsg &= CStr(Ex.Message) & "<br>"
      mStackTrace = Ex.StackTrace
    End Set
  End Property

  WriteOnly Property OLEDBEx() As OleDbException
    Set(ByVal Ex As OleDbException)
      Dim er As OleDbError
      ' OLE DB and SQL exceptions can carry several errors, and each one becomes its own line.
      For Each er In Ex.Errors
        mErrMsg &= CStr(er.Message) & "<br>"
      Next
      mStackTrace = Ex.StackTrace
    End Set
  End Property

  WriteOnly Property SQLEx() As SqlException
    Set(ByVal Ex As SqlException)
      Dim er As SqlError
      For Each er In Ex.Errors
        mErrMsg &= CStr(er.Message) & "<br>"
      Next
      mStackTrace = Ex.StackTrace
    End Set
  End Property

  Property Source() As String
    Get
      Return mSource
    End Get
    Set(ByVal Value As String)
      mSource = Value
    End Set
  End Property

  ReadOnly Property StackTrace() As String
    Get
      Return mStackTrace
    End Get
  End Property

  WriteOnly Property SysEx() As SystemException
    Set(ByVal Ex As SystemException)
      mErrMsg &= CStr(Ex.Message) & "<br>"
      mStackTrace = Ex.StackTrace
    End Set
  End Property
End Class
