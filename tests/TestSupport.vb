Imports System.Windows.Forms

' The tests share the program's static state (connection, status bar, open templates): one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers the dialogs that the program opens: a WinForms timer on the test's own thread, ticking inside
''' the dialog's modal loop, hands each newly shown form to the next action. A form that no action is
''' left for is closed and recorded, so a test never waits on a window.
''' </summary>
Public Class DialogAnswerer
    Implements IDisposable

    Private ReadOnly mTimer As New Timer With {.Interval = 150}
    Private ReadOnly mActions As New Queue(Of Action(Of Form))
    Private ReadOnly mSeen As New HashSet(Of Form)
    Public ReadOnly Unexpected As New List(Of String)
    Public ReadOnly Texts As New List(Of String)

    ''' <summary>Mono's file dialogs open in the folder that the last run remembered in ~/.mono/mwf_config;
    ''' when that folder is gone (an earlier checkout), the dialog never opens. Tests start without it.</summary>
    Shared Sub New()
        File.Delete(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".mono", "mwf_config"))
    End Sub

    Public Sub New(ByVal ParamArray iActions() As Action(Of Form))
        For Each lAction In iActions
            mActions.Enqueue(lAction)
        Next
        For Each lForm As Form In Application.OpenForms
            mSeen.Add(lForm)
        Next
        AddHandler mTimer.Tick, AddressOf OnTick
        mTimer.Start()
    End Sub

    Private Sub OnTick(ByVal sender As Object, ByVal e As EventArgs)
        For Each lForm As Form In Application.OpenForms
            If lForm.Visible AndAlso Not mSeen.Contains(lForm) Then
                mSeen.Add(lForm)
                Texts.Add(lForm.Text & ": " & AllText(lForm))
                If mActions.Count > 0 Then
                    mActions.Dequeue()(lForm)
                Else
                    Unexpected.Add(lForm.Text)
                    lForm.DialogResult = DialogResult.Cancel
                    lForm.Close()
                End If
                Exit For
            End If
        Next
    End Sub

    Public ReadOnly Property Pending As Integer
        Get
            Return mActions.Count
        End Get
    End Property

    ''' <summary>Clicks the button whose caption (without the mnemonic) is iCaption.</summary>
    Public Shared Function Click(ByVal iCaption As String) As Action(Of Form)
        Return Sub(ByVal iForm As Form) FindButton(iForm, iCaption).PerformClick()
    End Function

    Public Shared Function FindButton(ByVal iParent As Control, ByVal iCaption As String) As Button
        For Each lControl As Control In iParent.Controls
            If TypeOf lControl Is Button AndAlso String.Equals(lControl.Text.Replace("&", ""), iCaption, StringComparison.OrdinalIgnoreCase) Then Return CType(lControl, Button)
            Dim lFound = FindButton(lControl, iCaption)
            If lFound IsNot Nothing Then Return lFound
        Next
        Return Nothing
    End Function

    Public Shared Function Find(ByVal iParent As Control, ByVal iName As String) As Control
        Dim lFound = iParent.Controls.Find(iName, True)
        Return If(lFound.Length > 0, lFound(0), Nothing)
    End Function

    Private Shared Function AllText(ByVal iParent As Control) As String
        Dim lText As New System.Text.StringBuilder
        For Each lControl As Control In iParent.Controls
            lText.Append(lControl.Text).Append(" ").Append(AllText(lControl))
        Next
        Return lText.ToString
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Stop()
        mTimer.Dispose()
    End Sub
End Class
