Imports System.Collections.Generic
Imports System.Reflection

''' <summary>
''' Answers the message boxes a form opens while a test drives it, and keeps their texts. Mono's
''' message box is a form of its own; its text sits in the field msgbox_text.
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Public ReadOnly Texts As New List(Of String)
    Private ReadOnly mAnswers As Queue(Of DialogResult)
    Private ReadOnly mAnswered As New List(Of Form)
    Private WithEvents mTimer As New Timer

    Public Sub New(ByVal ParamArray Answers() As DialogResult)
        mAnswers = New Queue(Of DialogResult)(Answers)
        mTimer.Interval = 50
        mTimer.Start()
    End Sub

    Private Sub mTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mTimer.Tick
        Dim forms As New List(Of Form)
        For Each f As Form In Application.OpenForms
            forms.Add(f)
        Next
        For Each f As Form In forms
            If f.GetType().Name = "MessageBoxForm" AndAlso f.Visible AndAlso Not mAnswered.Contains(f) Then
                mAnswered.Add(f)
                Texts.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                f.DialogResult = If(mAnswers.Count > 0, mAnswers.Dequeue(), DialogResult.OK)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The last message shown, or "" when none was.
    ''' </summary>
    Public ReadOnly Property Last() As String
        Get
            If Texts.Count = 0 Then Return ""
            Return Texts(Texts.Count - 1)
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Dispose()
    End Sub

    ''' <summary>
    ''' A control of a form by its designer name.
    ''' </summary>
    Public Shared Function Ctl(ByVal Parent As Control, ByVal Name As String) As Object
        Return Parent.Controls.Find(Name, True)(0)
    End Function

    ''' <summary>
    ''' Clicks a button and answers what it shows on the way.
    ''' </summary>
    Public Shared Function Click(ByVal Parent As Control, ByVal Name As String, ByVal ParamArray Answers() As DialogResult) As Dialogs
        Dim d As New Dialogs(Answers)
        CType(Ctl(Parent, Name), Button).PerformClick()
        Application.DoEvents()
        d.Dispose()
        Return d
    End Function
End Class
