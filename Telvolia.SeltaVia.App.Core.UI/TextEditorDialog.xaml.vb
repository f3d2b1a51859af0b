' Lets the user edit a text value in a dialog and offers a popup list of target names for
' insertion. Init copies in the value and fills Targets with the non-blank target names, sorted by
' name. When one of two keys is released and the text between the last space and the caret is
' exactly "##", the popup opens at the caret, provided varListbox has items. Enter or a left click
' inserts the chosen name followed by "##" at the caret. Escape only closes the popup. Ok and
' Cancel close the dialog with DialogResult True or False.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Public Class TextEditorDialog
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private _value As String
    ''' <summary>
    ''' Init appends to this list and never clears it, so calling Init twice adds every name again.
    ''' </summary>
    Private _targets as New List(Of ComboBoxItem)

    Public Property Value As String
        Get
            Return _value
        End Get
        Set(value As String)
            _value = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
        End Set
    End Property

    Public Property Targets As List(Of ComboBoxItem)
        Get
            Return _targets
        End Get
        Set(value As List(Of ComboBoxItem))
            _targets = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Targets"))
        End Set
    End Property


    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The value parameter is only read, so edits reach the caller through Value and not through
    ''' the ByRef argument. Targets with blank or whitespace names are skipped.
    ''' </summary>
    Public Sub Init(ByRef value As String, targets As Dictionary(Of String, Model.Target))
        Me.Value = value
        For Each target In targets.Where(Function(f) Not String.IsNullOrWhiteSpace(f.Value.Name)).OrderBy(Function(f) f.Value.Name)
            Me.Targets.Add(new ComboBoxItem() With {.Content = target.Value.Name})
        Next

        ' List.Add raises no change notification, so bindings to Targets are refreshed explicitly
        ' once the names are added.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Targets"))
    End Sub

    Private Sub TextEditorDialog_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtEditor.Focus()
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub Button_Click_Ok(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub txtEditor_KeyUp(sender As Object, e As Input.KeyEventArgs)
        Dim txtbox As TextBox
        txtbox = CType(sender, TextBox)
        ' A caret at 0 is skipped because the lookback below searches from CaretIndex - 1.
        If txtbox.CaretIndex <> 0 Then
            If e.Key = Input.Key.Oem2 OrElse e.Key = Input.Key.OemPeriod Then
                Dim targetText As String = txtbox.Text
                ' For text "ab ##" with the caret at 5, the search starts at index 4 and finds the
                ' space at 2. Substring(2, 3) is " ##", which trims to "##" and opens the popup.
                Dim start As Integer = targetText.LastIndexOf(" ", txtbox.CaretIndex - 1)
                ' When there is no space before the caret, the check covers everything from the
                ' start of the text, so "##" on its own also matches.
                If start < 0 Then start = 0
                If targetText.Substring(start, txtbox.CaretIndex - start).Trim.ToLower = "##" Then ShowMethodsPopup(txtbox.GetRectFromCharacterIndex(txtbox.CaretIndex, True))
            End If
        End If
    End Sub

    Private Sub ShowMethodsPopup(placement_rect As Rect)
        ' An empty list opens nothing. Otherwise the first entry is selected and given focus, so
        ' Enter and Escape reach varListbox_KeyDown.
        If varListbox.Items.Count <> 0 Then
            varPopup.PlacementTarget = txtEditor
            varPopup.PlacementRectangle = placement_rect
            varPopup.IsOpen = True
            varListbox.SelectedIndex = 0
            varListbox.Focus()
            DirectCast(varListbox.SelectedItem, ListBoxItem).Focus()
        End If
    End Sub


    Private Sub varListbox_KeyDown(sender As Object, e As Input.KeyEventArgs)
        If varPopup.IsOpen = True Then
            Dim key As Input.Key = e.Key
            If key = Input.Key.Enter Then
                varPopup.IsOpen = False
                AddSelectionToText(CType(sender, ListBox))
            ElseIf key = Input.Key.Escape Then
                varPopup.IsOpen = False
            End If
            ' Every key is marked handled while the popup is open, so none of them route further.
            e.Handled = True
        End If
    End Sub

    Private Sub varListbox_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        AddSelectionToText(CType(sender, ListBox))
        varPopup.IsOpen = False
        e.Handled = True
    End Sub

    Private Sub AddSelectionToText(lb As ListBox)
        If txtEditor IsNot Nothing Then
            ' SelectedValue is the selected item here, and Content is read from it late-bound.
            Dim text = lb.SelectedValue.Content
            Dim index As Integer = txtEditor.CaretIndex
            ' With "ab ##" and the caret at 5, choosing "Foo" gives "ab ##Foo##", and the caret
            ' moves to 5 + 3 + 2 = 10.
            txtEditor.Text = txtEditor.Text.Insert(index, text & "##")
            txtEditor.CaretIndex = index + text.Length + 2
            txtEditor.Focus()
        End If
    End Sub
End Class
