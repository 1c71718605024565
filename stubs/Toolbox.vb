' Stand-in for the Toolbox helper library, which is not to be had here: its activation, a dialog
' that lets the user pick objects from a list, and a small progress window with a Cancel button.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Toolbox

Public Module Commons1
    ''' <summary>
    ''' The real library unlocks itself with the key. This stand-in has nothing to unlock.
    ''' </summary>
    Public Sub Activate(ByVal key As String)
    End Sub
End Module

''' <summary>
''' Lists objects by their public properties, one row each, and hands back the rows picked with OK.
''' </summary>
Public Class SelectObjectsDialog
    Inherits Form
    Private ReadOnly _prompt As New Label With {.Dock = DockStyle.Top, .Height = 28, .TextAlign = Drawing.ContentAlignment.MiddleLeft}
    Private ReadOnly _list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False}
    Private ReadOnly _ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
    Private ReadOnly _cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
    ''' <summary>
    ''' Set before ShowDialog, the objects shown selected. After OK, the objects picked.
    ''' </summary>
    Public Property SelectItems As Microsoft.VisualBasic.Collection

    Public Sub New()
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36}
        buttons.Controls.Add(_cancel)
        buttons.Controls.Add(_ok)
        Controls.Add(_list)
        Controls.Add(_prompt)
        Controls.Add(buttons)
        AcceptButton = _ok
        CancelButton = _cancel
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Drawing.Size(640, 360)
        AddHandler _ok.Click, AddressOf TakeSelection
    End Sub
    Public Property MultiSelect As Boolean
        Get
            Return _list.MultiSelect
        End Get
        Set(ByVal value As Boolean)
            _list.MultiSelect = value
        End Set
    End Property
    ''' <summary>
    ''' One column a public property of the items, one row an item. The ratio is the dialog's share
    ''' of the screen's height.
    ''' </summary>
    Public Sub PopulateItems(ByVal items As IEnumerable, ByVal title As String, ByVal prompt As String, ByVal ratio As Double)
        Text = title
        _prompt.Text = prompt
        _list.Items.Clear()
        _list.Columns.Clear()
        For Each item As Object In items
            Dim properties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(item)
            If _list.Columns.Count = 0 Then
                For Each p As PropertyDescriptor In properties
                    _list.Columns.Add(p.Name, 90)
                Next
            End If
            Dim cells As New List(Of String)
            For Each p As PropertyDescriptor In properties
                cells.Add(Convert.ToString(p.GetValue(item)))
            Next
            _list.Items.Add(New ListViewItem(cells.ToArray()) With {.Tag = item})
        Next
        ClientSize = New Drawing.Size(ClientSize.Width, CInt(Math.Max(200, Screen.PrimaryScreen.WorkingArea.Height * ratio)))
    End Sub
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        If SelectItems Is Nothing Then Return
        For Each row As ListViewItem In _list.Items
            For Each picked As Object In SelectItems
                If picked Is row.Tag Then row.Selected = True
            Next
        Next
    End Sub
    Private Sub TakeSelection(ByVal sender As Object, ByVal e As EventArgs)
        SelectItems = New Microsoft.VisualBasic.Collection()
        For Each row As ListViewItem In _list.Items
            If row.Selected Then SelectItems.Add(row.Tag)
        Next
    End Sub
End Class

''' <summary>
''' A text line, a progress bar and a Cancel button. The caller shows DisplayForm and calls Running
''' as its work goes on.
''' </summary>
Public Class ProgressionBarX
    Implements IDisposable
    Private ReadOnly _text As New Label With {.Dock = DockStyle.Top, .Height = 28}
    Private ReadOnly _bar As New ProgressBar With {.Dock = DockStyle.Top, .Minimum = 0, .Maximum = 100}
    Private ReadOnly _cancel As New Button With {.Text = "Cancel", .Dock = DockStyle.Bottom}
    Public ReadOnly Property DisplayForm As New Form With {.Text = "Progress", .ControlBox = False, .FormBorderStyle = FormBorderStyle.FixedDialog,
                                                           .StartPosition = FormStartPosition.CenterScreen, .ClientSize = New Drawing.Size(360, 96)}
    Public ReadOnly Property CancelClicked As Boolean

    Public Sub New(ByVal owner As IWin32Window)
        DisplayForm.Controls.Add(_cancel)
        DisplayForm.Controls.Add(_bar)
        DisplayForm.Controls.Add(_text)
        DisplayForm.Owner = TryCast(owner, Form)
        AddHandler _cancel.Click, Sub() _CancelClicked = True
    End Sub
    ''' <summary>
    ''' Shows the text and the percentage, a percentage past 100 as full, and lets the window handle
    ''' its events, so that it repaints and a Cancel click is seen.
    ''' </summary>
    Public Sub Running(ByVal text As String, ByVal percent As Integer)
        _text.Text = text
        _bar.Value = Math.Max(0, Math.Min(100, percent))
        Application.DoEvents()
    End Sub
    Public Sub Close()
        DisplayForm.Close()
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        DisplayForm.Dispose()
    End Sub
End Class

End Namespace
