' Acts as the drag-and-drop target for the designer's WPF list views. DragOver decides the allowed
' effect, and Drop carries out the move. Lists are told apart by their ListView Name (lvPage,
' mainListView, lvRepeat, lvPageElements). A page carries its payload as the first control of its
' first group, so Drop wraps a control into a new page or unwraps a page into its control as items
' cross between page lists and control lists. Before an element leaves its context, Drop looks for
' value Goto links pointing to it or from it, asks a Yes/No question, and then either clears those
' links to Guid.Empty or aborts. Cases with no special handling go to the GongSolutions default
' handler, followed by a selection fix-up.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports DalnoFen.Interfaces.BriteNex
Imports GongSolutions.Wpf.DragDrop
Imports Telvolia.SeltaVia.App.Core.Model

''' <summary>
''' GongSolutions calls DragOver repeatedly while an item hovers over a list, and Drop once when it
''' is released.
''' </summary>
Public Class MyDefaultDropHandler
    Implements IDropTarget

    ''' <summary>
    ''' Caption of every confirmation dialog that Drop shows.
    ''' </summary>
    Public Const WINDOW_TITLE = "Business-App-Designer / Baustein verschieben"
    ''' <summary>
    ''' Shown when other controls' values have a Goto equal to the dragged element's or page's Id.
    ''' </summary>
    Public Const MSG_ELEMENT_IS_TARGET = "Baustein wird als Ziel in einer Werteliste genutzt. Möchten Sie den Baustein wirklich verschieben und die Zuordnung löschen?"
    ''' <summary>
    ''' Shown when the app's TargetPageIdAfterSendResult equals the dragged element's or page's Id.
    ''' </summary>
    Public Const MSG_ELEMENT_IS_APP_TARGET = "Den Baustein welchen Sie verschieben möchten wird aktuell als Ziel nach dem Senden genutzt." & vbCrLf &
        "Möchten Sie den Baustein wirklich verschieben und die Zuordnung löschen?"

    ''' <summary>
    ''' Shown when the dragged element's own values carry Goto targets.
    ''' </summary>
    Public Const MSG_ELEMENT_HAS_TARGET = "Der Baustein enthält in der Werteliste Ziele. Möchten Sie den Baustein wirklich verschieben und die Zuordnungen löschen?"

    ''' <summary>
    ''' Starts from the effect and adorner chosen by the default handler and then overrides them.
    ''' Each rejection returns at once, so a None effect is never overwritten later.
    ''' </summary>
    Public Sub DragOver(dropInfo As IDropInfo) Implements IDropTarget.DragOver
        GongSolutions.Wpf.DragDrop.DragDrop.DefaultDropHandler.DragOver(dropInfo)
        ' Group controls are refused outright. This test looks at dropInfo.Data, not
        ' DragInfo.Data.
        If TypeOf dropInfo.Data Is GroupFormControl Then
            dropInfo.Effects = DragDropEffects.None
            Return
        End If
        ' wenn Element und Ziel unterschiedliche sind, darf nicht verschoben werden
        If dropInfo.DragInfo.VisualSource.GetType IsNot dropInfo.VisualTarget.GetType Then
            dropInfo.Effects = DragDropEffects.None
            Return
        End If

        ' Uses And rather than AndAlso, so both GetType tests always run. A drop is refused only
        ' when the target collection is neither a page collection nor a control collection.
        If dropInfo.TargetCollection.GetType IsNot GetType(ObservableCollection(Of IPage)) And
                dropInfo.TargetCollection.GetType IsNot GetType(ObservableCollection(Of IFormControl)) Then
            dropInfo.Effects = DragDropEffects.None
            Return
        End If

        ' Copy is the default. Only the three named source lists switch to Move, so a source such
        ' as lvPageElements keeps Copy.
        dropInfo.Effects = DragDropEffects.Copy
        If TypeOf dropInfo.DragInfo.VisualSource Is ListView Then
            If (TryCast(dropInfo.DragInfo.VisualSource, ListView)).Name = "lvPage" Then
                dropInfo.Effects = DragDropEffects.Move
            End If
            If (TryCast(dropInfo.DragInfo.VisualSource, ListView)).Name = "mainListView" Then
                dropInfo.Effects = DragDropEffects.Move
            End If
            If (TryCast(dropInfo.DragInfo.VisualSource, ListView)).Name = "lvRepeat" Then
                dropInfo.Effects = DragDropEffects.Move
            End If
            ' Repeats cannot nest. A Repeat control, or a page whose first control is a Repeat, is
            ' refused on lvRepeat even after Move was set above.
            If TypeOf dropInfo.VisualTarget Is ListView AndAlso (TryCast(dropInfo.VisualTarget, ListView)).Name = "lvRepeat" Then
                If TypeOf dropInfo.DragInfo.Data Is FormControlDesigner AndAlso CType(dropInfo.DragInfo.Data, FormControlDesigner).Type = DalnoFen.Types.FormControlType.Repeat Then
                    dropInfo.Effects = DragDropEffects.None
                End If
                If TypeOf dropInfo.DragInfo.Data Is PageDesigner Then
                    Dim page As PageDesigner = CType(dropInfo.DragInfo.Data, PageDesigner)
                    ' This assumes the page has a group.
                    If TypeOf page.Content.First.FormControls.FirstOrDefault Is FormControlDesigner AndAlso CType(page.Content.First.FormControls.First, FormControlDesigner).Type = DalnoFen.Types.FormControlType.Repeat Then
                        dropInfo.Effects = DragDropEffects.None
                    End If
                End If
            End If
        End If
        ' The insert adorner is set even when the effect ended as None.
        dropInfo.DropTargetAdorner = GongSolutions.Wpf.DragDrop.DropTargetAdorners.Insert
    End Sub

    ''' <summary>
    ''' Dispatches on the target list's name and the dragged data's type. Some branches finish the
    ''' drop themselves and exit. Others only clean up references and then rely on the standard
    ''' branch at the end to perform the move.
    ''' </summary>
    Public Sub Drop(dropInfo As IDropInfo) Implements IDropTarget.Drop
        Dim droppedData As PageDesigner
        Dim app As WorkflowAppDesigner

        ' Drop repeats the check from DragOver instead of trusting the effect it chose.
        If dropInfo.DragInfo.VisualSource.GetType IsNot dropInfo.VisualTarget.GetType Then
            dropInfo.Effects = DragDropEffects.None
            Return
        End If
        ' Assumes the target is a ListView. The check above only proves it has the same type as
        ' the source.
        Dim target = CType(dropInfo.VisualTarget, ListView)

        ' Verschieben von form Designer vom Foerm Editor in leere Fläche vom Lauf Editor
        If target.Name = "mainListView" And TypeOf dropInfo.DragInfo.Data Is PageDesigner Then
            ' The page is unwrapped into its first control. A page without a group or without
            ' controls is not dropped. DragInfo.Data now points at the control.
            Dim pageGroup As IFormControl = CType(dropInfo.DragInfo.Data, PageDesigner).Content.FirstOrDefault
            ' Uses FirstOrDefault twice, so a page with no group, or a group with no controls,
            ' ends the drop without any change.
            If pageGroup Is Nothing OrElse Not pageGroup.FormControls.Any Then Exit Sub
            dropInfo.DragInfo.Data = pageGroup.FormControls.First
            ' The ItemsSource of mainListView is treated as a control collection. The unwrapped
            ' control goes in at the insert index.
            CType(target.ItemsSource, ObservableCollection(Of IFormControl)).Insert(dropInfo.InsertIndex, dropInfo.DragInfo.Data)
            Dim sourceListView As ListView = CType(dropInfo.DragInfo.VisualSource, ListView)
            ' From lvPageElements the page stays where it is. Control then skips every other
            ' branch, so Drop ends with only the insert done.
            If sourceListView.Name <> "lvPageElements" Then
                ' Removes dropInfo.Data, not the reassigned DragInfo.Data, from the source's page
                ' collection.
                CType(sourceListView.ItemsSource, ObservableCollection(Of IPage)).Remove(dropInfo.Data)
                Exit Sub
            End If
        Else
            ' wenn form Element auf Seite gedroppt wird
            If target.Name = "lvPage" And TypeOf dropInfo.DragInfo.Data Is FormControlDesigner Then

                ' Reference cleanup runs only when the target's DataContext is a
                ' PagesListViewControl. Otherwise the control is wrapped without any checks.
                If TypeOf CType(dropInfo.VisualTarget, ListView).DataContext Is PagesListViewControl Then
                    Dim fc As FormControlDesigner = dropInfo.DragInfo.Data
                    app = CType(CType(dropInfo.VisualTarget, ListView).DataContext, PagesListViewControl).App
                    If app Is Nothing Then Return
                    ' Incoming links are searched only among the controls of the repeat returned
                    ' for this element.
                    Dim repeat As FormControlDesigner = fc.GetRepeatControlForElement(app, fc)
                    Dim hasTargets As Boolean = False
                    ' hasTargets becomes True at the first sibling value whose Goto equals fc.Id.
                    ' Answering No aborts with nothing changed. Answering Yes clears every such
                    ' Goto.
                    For Each p As IFormControl In repeat.FormControls.Where(Function(f) f.Values.Any)
                        If p.Values.Where(Function(v) v.Goto = fc.Id).FirstOrDefault IsNot Nothing Then
                            hasTargets = True
                            Exit For
                        End If
                    Next
                    If hasTargets Then
                        If MsgBox(MSG_ELEMENT_IS_TARGET, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, WINDOW_TITLE) = vbNo Then
                            Exit Sub
                        Else
                            For Each p As IFormControl In repeat.FormControls.Where(Function(f) f.Values.Any)
                                For Each v As IValue In p.Values.Where(Function(f) f.Goto = fc.Id)
                                    v.Goto = Guid.Empty
                                Next

                            Next
                        End If
                    End If
                    ' A second, independent check on fc's own outgoing links. Answering Yes resets
                    ' the Goto of every value, including values that were already empty.
                    If fc.Values.Where(Function(f) f.Goto <> Guid.Empty).Any Then
                        If MsgBox(MSG_ELEMENT_HAS_TARGET, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, WINDOW_TITLE) = vbNo Then
                            Exit Sub
                        Else
                            For Each v As IValue In fc.Values
                                v.Goto = Guid.Empty
                            Next
                        End If
                    End If

                    ' SetTargets runs after any clearing and only if fc has values. Here it gets
                    ' Nothing as its third argument, unlike the page-to-repeat case, which passes
                    ' a repeat control.
                    If fc.Values.Any Then
                        fc.SetTargets(app, True, Nothing, False)
                    End If
                End If

                ' Builds a new page containing a new group with a fresh Guid, with the control as
                ' the group's only child. DragInfo.Data is replaced so that the page, not the
                ' control, is inserted.
                With CType(target.ItemsSource, ObservableCollection(Of IPage))
                    droppedData = New PageDesigner
                    Call droppedData.Content.Add(New GroupFormControl With {.Id = Guid.NewGuid()})
                    Call droppedData.Content.First.FormControls.Add(dropInfo.DragInfo.Data)
                    dropInfo.DragInfo.Data = droppedData

                    .Insert(dropInfo.InsertIndex, dropInfo.DragInfo.Data)
                End With
                ' Selects the new page.
                CType(dropInfo.VisualTarget, ListView).SelectedIndex = dropInfo.InsertIndex

                Dim lv As ListView = CType(dropInfo.DragInfo.VisualSource, ListView)
                ' Assumes the source holds controls and removes dropInfo.Data from it.
                CType(lv.ItemsSource, ObservableCollection(Of IFormControl)).Remove(dropInfo.Data)
            Else
                ' wenn form Element in repeat gedroppt wird
                If target.Name = "lvRepeat" And TypeOf dropInfo.DragInfo.Data Is IFormControl AndAlso CType(dropInfo.DragInfo.VisualSource, ListView).Name <> "lvPageElements" Then
                    Dim sourceName As String = (CType(dropInfo.DragInfo.VisualSource, ListView)).Name
                    Dim sourceItems As ObservableCollection(Of IFormControl) = CType(dropInfo.DragInfo.VisualSource, ListView).ItemsSource
                    ' Compares the two ListViews' hash codes to tell reordering inside the same
                    ' repeat from an arrival from elsewhere. Reordering skips all prompts.
                    If (CType(dropInfo.DragInfo.VisualSource, ListView)).GetHashCode <> target.GetHashCode Then
                        ' Reads App late-bound from the main window, so a window without an App
                        ' member fails only at run time.
                        Dim mainApp As WorkflowAppDesigner = CObj(Application.Current.MainWindow).App
                        If mainApp Is Nothing Then Exit Sub
                        Dim fc As FormControlDesigner = dropInfo.DragInfo.Data
                        ' The app-level after-send target is checked only when the control does
                        ' not come from another repeat.
                        If sourceName <> "lvRepeat" Then
                            If mainApp.TargetPageIdAfterSendResult = fc.Id Then
                                If MsgBox(MSG_ELEMENT_IS_APP_TARGET, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, WINDOW_TITLE) = vbNo Then
                                    Exit Sub
                                Else
                                    mainApp.TargetPageIdAfterSendResult = Guid.Empty
                                End If
                            End If
                        End If

                        Dim hasTargets As Boolean = False
                        ' Excludes fc itself, so a value of fc pointing at its own Id does not
                        ' count as an incoming link.
                        For Each p As IFormControl In sourceItems.Where(Function(f) f.Id <> fc.Id And f.Values.Any)
                            If p.Values.Where(Function(v) v.Goto = fc.Id).FirstOrDefault IsNot Nothing Then
                                hasTargets = True
                                Exit For
                            End If
                        Next
                        If hasTargets Then
                            If MsgBox(MSG_ELEMENT_IS_TARGET, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, WINDOW_TITLE) = vbNo Then
                                Exit Sub
                            Else
                                For Each p As IFormControl In sourceItems.Where(Function(f) f.Id <> fc.Id And f.Values.Any)
                                    For Each v As IValue In p.Values.Where(Function(f) f.Goto = fc.Id)
                                        v.Goto = Guid.Empty
                                    Next
                                Next
                            End If
                        End If
                        If fc.Values.Where(Function(f) f.Goto <> Guid.Empty).Any Then
                            If MsgBox(MSG_ELEMENT_HAS_TARGET, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, WINDOW_TITLE) = vbNo Then
                                Exit Sub
                            Else
                                For Each v As IValue In fc.Values
                                    v.Goto = Guid.Empty
                                Next
                            End If
                        End If

                    End If
                End If
                ' Moving a control from a repeat to mainListView runs the same two checks against
                ' the repeat's other items. The standard branch then performs the move.
                If target.Name = "mainListView" And TypeOf dropInfo.DragInfo.Data Is IFormControl Then
                    If TypeOf (dropInfo.DragInfo.VisualSource) Is ListView AndAlso (TryCast(dropInfo.DragInfo.VisualSource, ListView)).Name = "lvRepeat" Then
                        Dim fc As FormControlDesigner = dropInfo.DragInfo.Data
                        Dim lvRepeat As ListView = dropInfo.DragInfo.VisualSource
                        Dim sourceItems As ObservableCollection(Of IFormControl) = lvRepeat.ItemsSource
                        Dim hasTargets As Boolean = False

                        For Each p As IFormControl In sourceItems.Where(Function(f) f.Id <> fc.Id And f.Values.Any)
                            If p.Values.Where(Function(v) v.Goto = fc.Id).FirstOrDefault IsNot Nothing Then
                                hasTargets = True
                                Exit For
                            End If
                        Next
                        If hasTargets Then
                            If MsgBox(MSG_ELEMENT_IS_TARGET, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, WINDOW_TITLE) = vbNo Then
                                Exit Sub
                            Else
                                For Each p As IFormControl In sourceItems.Where(Function(f) f.Id <> fc.Id And f.Values.Any)
                                    For Each v As IValue In p.Values.Where(Function(f) f.Goto = fc.Id)
                                        v.Goto = Guid.Empty
                                    Next
                                Next
                            End If
                        End If
                        If fc.Values.Where(Function(f) f.Goto <> Guid.Empty).Any Then
                            If MsgBox(MSG_ELEMENT_HAS_TARGET, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, WINDOW_TITLE) = vbNo Then
                                Exit Sub
                            Else
                                For Each v As IValue In fc.Values
                                    v.Goto = Guid.Empty
                                Next
                            End If
                        End If


                    End If
                End If
                ' A page dropped into a repeat is unwrapped into its first control. Content.First
                ' assumes the page has a group. A group with no controls gives Nothing, and then
                ' the drop does nothing.
                If target.Name = "lvRepeat" And TypeOf dropInfo.DragInfo.Data Is IPage Then
                    Dim pageElement As IFormControl = CType(dropInfo.DragInfo.Data, PageDesigner).Content.First.FormControls.FirstOrDefault
                    If pageElement IsNot Nothing Then
                        Dim setTargets As Boolean = False
                        Dim myApp As WorkflowAppDesigner = Nothing
                        ' Checks run only for a PagesListViewControl source other than
                        ' lvPageElements. Otherwise myApp stays Nothing and setTargets stays
                        ' False, and the element is inserted unchecked.
                        If TypeOf CType(dropInfo.DragInfo.VisualSource, ListView).DataContext Is PagesListViewControl AndAlso CType(dropInfo.DragInfo.VisualSource, ListView).Name <> "lvPageElements" Then
                            myApp = CType(CType(dropInfo.DragInfo.VisualSource, ListView).DataContext, PagesListViewControl).App
                            If myApp Is Nothing Then Return
                            ' Incoming links to the page are values whose Goto equals the page's
                            ' own Id, not the element's Id.
                            Dim pageId As Guid? = CType(dropInfo.DragInfo.Data, PageDesigner).Id
                            If myApp.TargetPageIdAfterSendResult = pageId Then
                                If MsgBox(MSG_ELEMENT_IS_APP_TARGET, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, WINDOW_TITLE) = vbNo Then
                                    Exit Sub
                                Else
                                    myApp.TargetPageIdAfterSendResult = Guid.Empty
                                End If
                            End If

                            Dim hasTargets As Boolean = False
                            ' Scans every control in every group of every page. hasTargets breaks
                            ' out of all three loop levels at the first hit.
                            For Each p As IPage In myApp.Pages

                                For Each f As IFormControl In p.Content

                                    For Each fc As IFormControl In f.FormControls.Where(Function(fc2) fc2.Values.Any)
                                        If fc.Values.Where(Function(v) v.Goto = pageId).FirstOrDefault IsNot Nothing Then

                                            hasTargets = True
                                            Exit For

                                        End If
                                    Next
                                    If hasTargets Then
                                        Exit For
                                    End If
                                Next
                                If hasTargets Then
                                    Exit For
                                End If
                            Next

                            If hasTargets Then
                                If MsgBox(MSG_ELEMENT_IS_TARGET, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, WINDOW_TITLE) = vbNo Then
                                    Exit Sub
                                Else
                                    ' Clearing walks all pages again, because the search above
                                    ' stopped at its first hit.
                                    For Each p As IPage In myApp.Pages

                                        For Each f As IFormControl In p.Content

                                            For Each fc As IFormControl In f.FormControls.Where(Function(fc2) fc2.Values.Any)
                                                For Each v As IValue In fc.Values.Where(Function(e) e.Goto = pageId)
                                                    v.Goto = Guid.Empty
                                                Next
                                            Next
                                        Next
                                    Next
                                End If
                            End If

                            ' A Goto counts as resolved if a control with that Id exists in any
                            ' page's groups. The prompt appears only when none of the targets
                            ' resolve. For example, with two targets of which one matches a
                            ' control, both are kept and no question is asked.
                            If pageElement.Values.Any Then
                                Dim targets = pageElement.Values.Where(Function(f) f.Goto <> Guid.Empty)
                                If targets.Any Then
                                    Dim hasTargetWithPageId As Boolean = False
                                    For Each value As IValue In targets
                                        For Each p As IPage In myApp.Pages
                                            For Each contentControl As IFormControl In p.Content
                                                Dim exist As IFormControl = contentControl.FormControls.Where(Function(fc) fc.Id = value.Goto).FirstOrDefault
                                                If exist IsNot Nothing Then
                                                    hasTargetWithPageId = True
                                                    Exit For
                                                End If
                                            Next
                                            If hasTargetWithPageId Then
                                                Exit For
                                            End If
                                        Next
                                        If hasTargetWithPageId Then
                                            Exit For
                                        End If
                                    Next
                                    If Not hasTargetWithPageId Then
                                        ' Unlike the other prompts, this one has no Question icon.
                                        If MsgBox(MSG_ELEMENT_HAS_TARGET, MsgBoxStyle.YesNo, WINDOW_TITLE) = vbNo Then
                                            Exit Sub
                                        Else
                                            For Each v As IValue In pageElement.Values
                                                v.Goto = Guid.Empty
                                            Next
                                        End If
                                    End If
                                End If
                                ' Clearing keeps the values, so any element with values still gets
                                ' SetTargets.
                                If pageElement.Values.Any Then
                                    setTargets = True
                                End If
                            End If
                        End If
                        ' From here on, DragInfo.Data refers to the control rather than the page.
                        dropInfo.DragInfo.Data = pageElement

                        CType(target.ItemsSource, ObservableCollection(Of IFormControl)).Insert(dropInfo.InsertIndex, pageElement)
                        CType(dropInfo.VisualTarget, ListView).SelectedIndex = dropInfo.InsertIndex

                        Dim lv As ListView = CType(dropInfo.DragInfo.VisualSource, ListView)
                        ' The page is removed only if the source list holds pages. A control-list
                        ' source keeps its item.
                        If TypeOf lv.ItemsSource Is ObservableCollection(Of IPage) Then
                            CType(lv.ItemsSource, ObservableCollection(Of IPage)).Remove(dropInfo.Data)
                        End If
                        ' Runs only after the insert and the removal, and passes the repeat
                        ' control looked up for the element.
                        If setTargets Then
                            CType(pageElement, FormControlDesigner).SetTargets(myApp, True, CType(pageElement, FormControlDesigner).GetRepeatControlForElement(myApp, CType(pageElement, FormControlDesigner)), False)
                        End If
                        ' Leaving here keeps the standard branch from inserting the element a
                        ' second time.
                        Exit Sub
                    End If
                Else

                    ' Standard Verhalten
                    GongSolutions.Wpf.DragDrop.DragDrop.DefaultDropHandler.Drop(dropInfo)
                    ' A target collection that is a collection view is refreshed so that sorting
                    ' and filtering apply to the new item.
                    Dim view As ICollectionView = TryCast(dropInfo.TargetCollection, ICollectionView)
                    If view IsNot Nothing Then
                        view.Refresh()
                    End If

                    ' Dragging from mainListView to another list removes the source item
                    ' explicitly after the default drop.
                    If CType(dropInfo.DragInfo.VisualSource, ListView).Name = "mainListView" AndAlso dropInfo.DragInfo.VisualSource IsNot dropInfo.VisualTarget Then
                        CType(CType(dropInfo.DragInfo.VisualSource, ListView).ItemsSource, ObservableCollection(Of IFormControl)).Remove(dropInfo.DragInfo.SourceItem)
                    End If
                    ' Any exception while setting the selection is swallowed, because the drop
                    ' itself has already happened.
                    Try
                        If CType(dropInfo.DragInfo.VisualSource, ListView).Name = "lvPageElements" Then
                            CType(dropInfo.VisualTarget, ListView).SelectedIndex = dropInfo.InsertIndex
                        Else
                            ' Within the same list, moving an item down shifts the insert point
                            ' back by one. For example, SourceIndex 1 with InsertIndex 4 lands at
                            ' 3. Moving up, SourceIndex 4 with InsertIndex 1 lands at 1.
                            If dropInfo.DragInfo.VisualSource IsNot dropInfo.VisualTarget OrElse dropInfo.DragInfo.SourceIndex >= dropInfo.InsertIndex Then
                                CType(dropInfo.VisualTarget, ListView).SelectedIndex = dropInfo.InsertIndex
                            Else
                                CType(dropInfo.VisualTarget, ListView).SelectedIndex = dropInfo.InsertIndex - 1
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Intentionally empty. All feedback is decided in DragOver.
    ''' </summary>
    Public Sub DragEnter(dropInfo As IDropInfo) Implements IDropTarget.DragEnter

    End Sub

    ''' <summary>
    ''' Intentionally empty, like DragEnter.
    ''' </summary>
    Public Sub DragLeave(dropInfo As IDropInfo) Implements IDropTarget.DragLeave

    End Sub

End Class
