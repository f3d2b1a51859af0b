' Drag-and-drop handlers for the GongSolutions WPF library. One reorders rows of a DataTable shown
' in a DataGrid, two act as drag sources, and one accepts drops into form-control lists. Apart
' from a group dragged from the element list, drops are refused unless source and target visuals
' have the same runtime type. The element drag source hands over a configured clone of the dragged
' control, wrapped in a new page and group in the Profi layout. Exceptions in drops and in drag
' sources are shown in a message box rather than rethrown.
Imports System.Windows
Imports System.Windows.Media
Imports GongSolutions.Wpf.DragDrop
Imports GongSolutions.Wpf.DragDrop.Utilities
Imports System.Data
Imports System.Windows.Controls
Imports System.ComponentModel
Imports DalnoFen.Interfaces
Imports DalnoFen.Types
Imports System.Collections.ObjectModel
Imports Telvolia.SeltaVia.App.Core.Services
Imports Telvolia.SeltaVia.App.Core.Model

''' <summary>
''' Reorders rows within one DataGrid bound to a DataView. DragOver keeps the library default and
''' only swaps in the insert adorner.
''' </summary>
Public Class MyDataTableDropHandler
    Implements IDropTarget

    Public Sub DragEnter(dropInfo As IDropInfo) Implements IDropTarget.DragEnter

    
    End Sub
    Public Sub DragOver(dropInfo As IDropInfo) Implements IDropTarget.DragOver
        GongSolutions.Wpf.DragDrop.DragDrop.DefaultDropHandler.DragOver(dropInfo)

        dropInfo.DropTargetAdorner = DropTargetAdorners.Insert


    End Sub

    Public Sub DragLeave(dropInfo As IDropInfo) Implements IDropTarget.DragLeave

    End Sub
    Public Sub Drop(ByVal dropInfo As IDropInfo) Implements IDropTarget.Drop
        Try
            ' Comparing runtime types refuses drops from a different kind of control, though two
            ' separate DataGrids would still pass this check.
            If dropInfo.DragInfo.VisualSource.GetType IsNot dropInfo.VisualTarget.GetType Then
                dropInfo.Effects = DragDropEffects.None
                Exit Sub
            End If

            ' Assumes the target is a DataGrid whose ItemsSource is a DataView and the dragged
            ' item is a DataRowView. Anything else throws and ends in the message box below.
            Dim dg As DataGrid = dropInfo.VisualTarget
            Dim sourceData As DataRowView = dropInfo.DragInfo.Data

            Dim sourceDataTable As DataTable = CType(dg.ItemsSource, DataView).Table
            Dim newSourceDataRow As DataRow = sourceDataTable.NewRow
            newSourceDataRow.ItemArray = sourceData.Row.ItemArray
            ' Removing a source row that lies above the target shifts the later rows up. For
            ' example, moving row 1 to insert index 4 removes row 1 first, so inserting at 3 lands
            ' it before the same neighbour.
            Dim insertIndex As Integer = dropInfo.UnfilteredInsertIndex
            If sourceDataTable.Rows.IndexOf(sourceData.Row) < insertIndex Then
                insertIndex -= 1
            End If
            ' The inserted row is a new DataRow carrying the copied values, not the original row
            ' object. Refresh makes the grid show the new order.
            sourceDataTable.Rows.Remove(sourceData.Row)
            sourceDataTable.Rows.InsertAt(newSourceDataRow, insertIndex)
            dg.Items.Refresh()
        Catch ex As Exception
            MsgBox(ex.Message, vbCritical)
        End Try

    End Sub
End Class
 ''' <summary>
 ''' Drag source that lets every drag start but sets no data or effects in StartDrag. Its exceptions
 ''' are shown in a message box and returned as handled.
 ''' </summary>
 Public Class MyDefaultGroupDragHandler
    Implements IDragSource

    Public Sub DragCancelled() Implements IDragSource.DragCancelled
    End Sub

    Public Sub Dropped(dropInfo As IDropInfo) Implements IDragSource.Dropped
    End Sub

    Public Sub StartDrag(dragInfo As IDragInfo) Implements IDragSource.StartDrag
       

    End Sub

    Public Sub DragDropOperationFinished(operationResult As DragDropEffects, dragInfo As IDragInfo) Implements IDragSource.DragDropOperationFinished
    End Sub

    Public Function CanStartDrag(dragInfo As IDragInfo) As Boolean Implements IDragSource.CanStartDrag
        Return True
    End Function

    Public Function TryCatchOccurredException(exception As Exception) As Boolean Implements IDragSource.TryCatchOccurredException

        MsgBox(exception.Message, vbCritical)

        Return True
    End Function
End Class
''' <summary>
''' Drag source for the page-element list. It blocks System-category controls and, at drag start,
''' hands a prepared copy of the dragged control to the drop target instead of the list item itself.
''' </summary>
Public Class MyDefaultDragHandler
    Implements IDragSource

    Public Sub DragCancelled() Implements IDragSource.DragCancelled
    End Sub

    Public Sub Dropped(dropInfo As IDropInfo) Implements IDragSource.Dropped
    End Sub

    Public Sub StartDrag(dragInfo As IDragInfo) Implements IDragSource.StartDrag
        ' The source must be a ListView whose DataContext is a PageElementsListViewControl,
        ' otherwise the casts throw. When App is Nothing, nothing is set on dragInfo.
        Dim app As Model.WorkflowAppDesigner = CType(CType(dragInfo.VisualSource, ListView).DataContext, PageElementsListViewControl).App
        If Not app Is Nothing Then
            If app.Layout.PredefinedDesign = Design.Profi Then
                ' In the Profi layout a dropped control arrives wrapped in a new page holding
                ' one group. Groups and separators leave here without data or Copy effect.
                If Not TypeOf dragInfo.SourceItem Is Model.GroupFormControl AndAlso Not TypeOf dragInfo.SourceItem Is Model.SeparatorFormControl Then


                    ' The clone takes the app's LogTimestamp and is passed to
                    ' AppService.SetUniqueInputFieldName. Options, RadioButton and Checkbox
                    ' controls start with one default value entry, and barcodes become Code128
                    ' drawn white on black.
                    Dim page As Model.PageDesigner = New Model.PageDesigner()
                    Dim t As Model.GroupFormControl = New Model.GroupFormControl With {.Id = Guid.NewGuid()}
                    Dim s As Model.FormControlDesigner = dragInfo.SourceItem.Clone
                    s.LogTimestamp = app.LogTimestamp
                    Services.AppService.SetUniqueInputFieldName(app, s, Nothing, Nothing)
                    If s.Type = FormControlType.Options Or s.Type = FormControlType.RadioButton Or s.Type = FormControlType.Checkbox Then
                        s.Values.Add(New Model.ValueJson() With {.IsDefault = True})
                    End If

                    If s.Type = FormControlType.Barcode Then
                        s.BarcodeType = BarcodeTypesEnum.Code128
                        s.Color = System.Drawing.Color.White
                        s.BackColor = System.Drawing.Color.Black
                        s.PureBarcode = True
                    End If

                    t.FormControls.Add(s)
                    page.Content.Add(t)
                    dragInfo.Data = page
                Else
                    Exit Sub
                End If
            Else
                ' Outside Profi the clone travels alone. Unlike the Profi path, Text controls also
                ' take the layout's SchemaFontColor2, and the name is assigned after the defaults
                ' are applied.
                Dim s As Model.FormControlDesigner = dragInfo.SourceItem.Clone
                s.LogTimestamp = app.LogTimestamp
                If s.Type = FormControlType.Options Or s.Type = FormControlType.RadioButton Or s.Type = FormControlType.Checkbox Then
                    s.Values.Add(New Model.ValueJson() With {.IsDefault = True})
                End If
                If s.Type = FormControlType.Text Then
                    s.Color = app.Layout.SchemaFontColor2
                End If
                If s.Type = FormControlType.Barcode Then
                    s.BarcodeType = BarcodeTypesEnum.Code128
                    s.Color = System.Drawing.Color.White
                    s.BackColor = System.Drawing.Color.Black
                    s.PureBarcode = True
                End If

                Services.AppService.SetUniqueInputFieldName(app, s, Nothing, Nothing)
                dragInfo.Data = s
            End If

            ' Copy is set whenever data was prepared, whether that data is a page or a single
            ' control.
            dragInfo.Effects = DragDropEffects.Copy
        End If
    End Sub

    Public Sub DragDropOperationFinished(operationResult As DragDropEffects, dragInfo As IDragInfo) Implements IDragSource.DragDropOperationFinished
    End Sub

    Public Function CanStartDrag(dragInfo As IDragInfo) As Boolean Implements IDragSource.CanStartDrag
        Dim canMove As Boolean = True

        ' Items that are not a FormControlDesigner are always allowed to start a drag.
        Dim fcae As Model.FormControlDesigner = TryCast(dragInfo.SourceItem, Model.FormControlDesigner)
        ' System items cannot be dragged.
        If fcae IsNot Nothing AndAlso fcae.Category = CategoryTypeEnum.System Then
            canMove = False
        End If


        Return canMove
    End Function

    Public Function TryCatchOccurredException(exception As Exception) As Boolean Implements IDragSource.TryCatchOccurredException

        MsgBox(exception.Message, vbCritical)

        Return True
    End Function
End Class
''' <summary>
''' Drop target for lists of form controls. A group dragged from the list named lvPageElements is
''' treated as a copy that creates a new empty group. Everything else is a move between controls of
''' the same type.
''' </summary>
Public Class MyDefaultGroupDropHandler
    Implements IDropTarget
  
    Public Sub DragOver(dropInfo As IDropInfo) Implements IDropTarget.DragOver
        GongSolutions.Wpf.DragDrop.DragDrop.DefaultDropHandler.DragOver(dropInfo)
      
        ' ListView derives from ListBox, so a ListView named lvPageElements matches here too. The
        ' source is recognised by its control name.
        If TypeOf dropInfo.Data Is Model.GroupFormControl AndAlso TypeOf dropInfo.DragInfo.VisualSource Is ListBox Then
            Dim visualSource As ListBox = CType(dropInfo.DragInfo.VisualSource, ListBox)
            If visualSource.Name = "lvPageElements" Then
                dropInfo.Effects = DragDropEffects.Copy
                dropInfo.DropTargetAdorner = DropTargetAdorners.Insert
                Exit Sub
            End If
        End If
        ' A source of the same type gets Move with the insert line. Any other type gets None,
        ' which refuses the drop.
        If dropInfo.DragInfo.VisualSource.GetType IsNot dropInfo.VisualTarget.GetType Then
            dropInfo.Effects = DragDropEffects.None
        Else
            dropInfo.Effects = DragDropEffects.Move
            dropInfo.DropTargetAdorner = DropTargetAdorners.Insert
        End If
      

    End Sub

    Public Sub Drop(dropInfo As IDropInfo) Implements IDropTarget.Drop
        Try
            If TypeOf dropInfo.Data Is Model.GroupFormControl AndAlso TypeOf dropInfo.DragInfo.VisualSource Is ListBox Then
                Dim visualSource As ListBox = CType(dropInfo.DragInfo.VisualSource, ListBox)
                If visualSource.Name = "lvPageElements" Then
                    ' The dragged group itself is not inserted. A new GroupFormControl with a
                    ' fresh Id and default contents goes in at InsertIndex, so each such drop
                    ' creates an independent group.
                    Dim dest As System.Collections.IList = CType(dropInfo.TargetCollection, Collections.IList)
                    Dim index As Integer = dropInfo.InsertIndex
                    Dim po As New Model.GroupFormControl()
                    po.Id = Guid.NewGuid()
                  
                    dest.Insert(index, po)
                    If TypeOf dropInfo.TargetCollection Is ICollectionView Then
                        CType(dropInfo.TargetCollection, ICollectionView).Refresh()
                    End If
                    Exit Sub
                End If
                End If
                ' A drop from another kind of control is refused here as well, matching DragOver.
                If dropInfo.DragInfo.VisualSource.GetType IsNot dropInfo.VisualTarget.GetType Then
                dropInfo.Effects = DragDropEffects.None
                Exit Sub
            End If


            ' This is an exact type match. The drop is silently ignored unless the target is
            ' exactly ObservableCollection(Of BriteNex.IFormControl), so a derived type or another
            ' element type is rejected.
            If dropInfo.TargetCollection.GetType IsNot GetType(ObservableCollection(Of BriteNex.IFormControl)) Then
                Exit Sub
            End If

            ' The library's default handler performs the move from the source collection to the
            ' target collection.
            GongSolutions.Wpf.DragDrop.DragDrop.DefaultDropHandler.Drop(dropInfo)

            If TypeOf dropInfo.TargetCollection Is ICollectionView Then
                CType(dropInfo.TargetCollection, ICollectionView).Refresh()

            End If

            ' Make the moved item selected after sorting elements
            If dropInfo.DragInfo.VisualSource IsNot dropInfo.VisualTarget OrElse dropInfo.DragInfo.SourceIndex >= dropInfo.InsertIndex Then
                ' Within the same list, an item moved down is removed above the insertion point
                ' and ends one slot earlier. For example, moving index 1 to insert index 4 leaves
                ' it at index 3. From another list, or when moving up, the item sits at
                ' InsertIndex.
                CType(dropInfo.VisualTarget, ListBox).SelectedIndex = dropInfo.InsertIndex
            Else
                CType(dropInfo.VisualTarget, ListBox).SelectedIndex = dropInfo.InsertIndex - 1
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Public Sub DragEnter(dropInfo As IDropInfo) Implements IDropTarget.DragEnter
    End Sub
    Public Sub DragLeave(dropInfo As IDropInfo) Implements IDropTarget.DragLeave

    End Sub

End Class
