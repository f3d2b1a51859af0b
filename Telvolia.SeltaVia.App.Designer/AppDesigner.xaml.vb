' Loads an app or mapping definition from a user-chosen JSON file into the designer, choosing the
' behaviour by the current DesignMode. In app modes the loaded app either replaces the content of
' a same-named existing app, is added as a renamed copy, or is added as new; new apps are saved at
' once when the save command allows it. In mapping modes a loaded mapping is either copied into an
' existing mapping in place (OverrideMapping), added with a fresh Id and unique name
' (AddNewMapping), or attached as a new mapping to the current app or data list.
' CommandBinding_CanExecute_Local enables the command only when the object the active mode writes
' into is present.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading

Imports Telvolia.SeltaVia.App.Core.Definitions
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.UI

Imports Telvolia.SeltaVia.App.Core.Services
Imports Telvolia.SeltaVia.App.Core.Resources

Imports DalnoFen.Interfaces.BriteNex
Imports DalnoFen.Interfaces.Designer
Imports DalnoFen.Interfaces.Pris
Imports DalnoFen.Models.Pris
Imports DalnoFen.Types
Imports System.Windows
Imports log4net

Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Methods BEGIN - Events Alle Ribbons"
    ''' <summary>
    ''' Handles the load command. Each mode opens the same kind of JSON file dialog, rejects files
    ''' whose name does not end in .json (compared in lower case), parses the text and decides
    ''' between overwrite, copy and add. Any exception while reading, parsing or applying is caught
    ''' per mode and reported with a generic message box.
    ''' </summary>
    Private Sub CommandBinding_Executed_Load(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Using dialogOpenFileApp As New System.Windows.Forms.OpenFileDialog()
            Select Case DesignMode
                Case DesignModeEnum.Design, DesignModeEnum.Transformer
                    dialogOpenFileApp.Filter = "Json-Datei (*.json)|*.json"
                    dialogOpenFileApp.DefaultExt = ".json"
                    dialogOpenFileApp.Title = "App laden"
                    Dim result As System.Windows.Forms.DialogResult = dialogOpenFileApp.ShowDialog()
                    If result = System.Windows.Forms.DialogResult.OK Then
                        ' Return leaves through the Using block, so the dialog is still disposed.
                        If (Not (dialogOpenFileApp.FileName.ToLower.EndsWith(dialogOpenFileApp.DefaultExt))) Then
                            Return
                        End If
                        Try
                            Dim t_json As String
                            t_json = System.IO.File.ReadAllText(dialogOpenFileApp.FileName)
                            Dim t_load_app As WorkflowAppDesigner
                            t_load_app = AppService.LoadAppFromJson(t_json)
                            If (Not (t_load_app) Is Nothing) Then
                                ' A file whose layout uses no design (None) is rejected as not
                                ' being an app definition.
                                If (t_load_app.Layout.PredefinedDesign = DalnoFen.Types.Design.None) Then
                                    MsgBox("Die gewählte Datei enthält keine App-Definition.", MsgBoxStyle.Critical, Strings.AppDesigner_Title & " - App laden")
                                    Return
                                End If

                                ' An existing app counts as a match by Name alone, compared with
                                ' VB's default case-sensitive string equality.
                                Dim t_app_exists_same_name = (From c_app In configControlNew.Apps Where (c_app.Name = t_load_app.Name)).FirstOrDefault
                                If (Not (t_app_exists_same_name) Is Nothing) Then
                                    ' AbortRetryIgnore plus OkCancel adds up to the YesNoCancel
                                    ' button set, so the user gets Yes (overwrite), No (copy) or
                                    ' Cancel. Cancel matches neither branch below and changes
                                    ' nothing.
                                    Dim t_load_as = MsgBox($"Eine App mit dem Namen ""{t_load_app.Name}"" existiert bereits. Möchten Sie die App überschreiben oder unter einem neuen Namen anlegen?{Environment.NewLine}{Environment.NewLine}Ja = App überschreiben{Environment.NewLine}Nein = App unter neuem Namen anlegen", MsgBoxStyle.AbortRetryIgnore + MsgBoxStyle.OkCancel + MsgBoxStyle.Information, Strings.AppDesigner_Title & " - App laden")
                                    If (t_load_as = MsgBoxResult.Yes) Then
                                        'override app
                                        'is it current selected app?
                                        If (Me.App Is Nothing OrElse Me.App.Id <> t_app_exists_same_name.Id) Then
                                            configControlNew.App = t_app_exists_same_name
                                            configControlNew.Init(Me.App, GetMaxDropHeight(), True)
                                        End If

                                        ' Pages and resources are cleared and refilled item by
                                        ' item, so Me.App keeps its own collection objects while
                                        ' taking the loaded content.
                                        Me.App.Pages.Clear()
                                        Me.App.Resources.Clear()

                                        For Each c_page In t_load_app.Pages
                                            Me.App.Pages.Add(c_page)
                                        Next

                                        For Each c_resource In t_load_app.Resources
                                            Me.App.Resources.Add(c_resource)
                                        Next

                                        ' Id and Name are not copied, so the overwritten app keeps
                                        ' its identity and name; only content, settings and layout
                                        ' come from the file.
                                        Me.App.TargetPageIdAfterSendResult = t_load_app.TargetPageIdAfterSendResult
                                        Me.App.AllowSendWithInvalidData = t_load_app.AllowSendWithInvalidData
                                        Me.App.AllowTaskReAssign = t_load_app.AllowTaskReAssign

                                        Me.App.TaskDescription = t_load_app.TaskDescription
                                        Me.App.ValidUntil = t_load_app.ValidUntil
                                        Me.App.LogTimestamp = t_load_app.LogTimestamp
                                        Me.App.IsTaskOnly = t_load_app.IsTaskOnly

                                        Me.App.DefaultReportEnabled = t_load_app.DefaultReportEnabled
                                        Me.App.SchemaColorId = t_load_app.SchemaColorId

                                        Me.App.Layout.PredefinedDesign = t_load_app.Layout.PredefinedDesign
                                        Me.App.Layout.SchemaFontColor1 = t_load_app.Layout.SchemaFontColor1
                                        Me.App.Layout.SchemaFontColor2 = t_load_app.Layout.SchemaFontColor2
                                        Me.App.Layout.SchemaFontColor3 = t_load_app.Layout.SchemaFontColor3
                                        Me.App.Layout.SchemaColor1 = t_load_app.Layout.SchemaColor1
                                        Me.App.Layout.SchemaColor2 = t_load_app.Layout.SchemaColor2
                                        Me.App.Layout.SchemaColor3 = t_load_app.Layout.SchemaColor3

                                        ' The modification time is set to now rather than taken
                                        ' from the file.
                                        Me.App.ModifiedAt = DateTime.Now

                                        Me.App.ShowSummary = t_load_app.ShowSummary

                                        Me.App.ControlInputFieldNameChanged(Nothing)
                                        ' This branch only flags unsaved changes; unlike the copy
                                        ' and new-app branches, it does not run the save command.
                                        Me.App.HasUnsavedChanges = True

                                        t_load_app = Nothing


                                    ElseIf (t_load_as = MsgBoxResult.No) Then
                                        'new app
                                        t_load_app.Id = System.Guid.Empty
                                        ' The Id is cleared so the copy does not share the
                                        ' existing app's Id. If the suffixed name is taken too,
                                        ' the current time is appended.
                                        t_load_app.Name = String.Concat(t_load_app.Name, " (Kopie)")
                                        ' Only one further check is made: if "Name (Kopie)" is
                                        ' also taken, a timestamp in day.month.year
                                        ' hour:minute:second form is appended without checking
                                        ' that result again.
                                        If ((From c_app In configControlNew.Apps Where (c_app.Name = t_load_app.Name)).Any) Then
                                            t_load_app.Name &= " " & DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss")
                                        End If
                                        t_load_app.HasUnsavedChanges = True
                                        ' t_load_app and Me.App are the same object from here on,
                                        ' so clearing the flag on t_load_app after saving clears
                                        ' it on the current app.
                                        Me.App = t_load_app
                                        configControlNew.AddApp(Me.App)
                                        ' The unsaved flag is cleared only when the save command
                                        ' can execute and has run; otherwise the app stays marked
                                        ' as unsaved.
                                        If (CommonCommands.CommandSave.CanExecute(Nothing, Nothing)) Then
                                            CommonCommands.CommandSave.Execute(Nothing, Nothing)
                                            t_load_app.HasUnsavedChanges = False
                                        End If
                                    End If
                                Else
                                    ' No name clash: the loaded app gets an empty Id and is added
                                    ' and saved under its own name.
                                    t_load_app.HasUnsavedChanges = True
                                    t_load_app.Id = System.Guid.Empty
                                    Me.App = t_load_app
                                    configControlNew.AddApp(Me.App)
                                    If (CommonCommands.CommandSave.CanExecute(Nothing, Nothing)) Then
                                        CommonCommands.CommandSave.Execute(Nothing, Nothing)
                                        t_load_app.HasUnsavedChanges = False
                                    End If
                                End If

                                ' Called with the count after any add, so a copy or new app is
                                ' included.
                                HandleAppCount(configControlNew.Apps.Count)
                            End If
                        Catch ex As Exception
                            MsgBox("Fehler beim Öffnen der App-Datei!", MsgBoxStyle.Critical, Strings.AppDesigner_Title & " - App laden")
                        End Try
                    End If


                Case DesignModeEnum.Mapping
                    dialogOpenFileApp.Filter = "Json-Datei (*.json)|*.json"
                    dialogOpenFileApp.DefaultExt = ".json"
                    dialogOpenFileApp.Title = "Mapping laden"
                    Dim result As System.Windows.Forms.DialogResult = dialogOpenFileApp.ShowDialog()
                    If result = System.Windows.Forms.DialogResult.OK Then
                        If (Not (dialogOpenFileApp.FileName.ToLower.EndsWith(dialogOpenFileApp.DefaultExt))) Then
                            Return
                        End If
                        Try
                            Dim t_json As String
                            t_json = System.IO.File.ReadAllText(dialogOpenFileApp.FileName)
                            Dim t_load_mapping As Mapping
                            t_load_mapping = MappingService.FromJson(t_json)
                            If (Not (t_load_mapping) Is Nothing) Then
                                ' A mapping without an AppId is rejected as not being a mapping
                                ' definition.
                                If (t_load_mapping.AppId = Guid.Empty) Then
                                    MsgBox("Die gewählte Datei enthält keine Mapping-Definition.", MsgBoxStyle.Critical, Strings.AppDesigner_Title & " - Mapping laden")
                                    Return
                                End If

                                Dim t_app_id As Guid = Guid.Empty
                                If (t_load_mapping.Id.HasValue) Then
                                    t_app_id = t_load_mapping.Id.Value
                                End If

                                ' The match is by Id within the current app's mappings. When the
                                ' loaded Id is Nothing, the nullable comparison yields Nothing,
                                ' which Where treats as False, so the mapping is handled as new.
                                Dim t_mapping_exists = (From c_mapping In App.Mappings Where (c_mapping.Id = t_load_mapping.Id)).FirstOrDefault
                                If (Not (t_mapping_exists) Is Nothing) Then
                                    ' Same YesNoCancel choice as for apps; Cancel leaves the
                                    ' existing mapping untouched.
                                    Dim t_load_as = MsgBox("Ein Mapping mit dem Namen """ & t_mapping_exists.Name & """ existiert bereits für die gewählte App. Möchten Sie das Mapping überschreiben oder unter einem neuen Namen anlegen?" & System.Environment.NewLine & System.Environment.NewLine & "Ja = Mapping überschreiben" & System.Environment.NewLine & "Nein = Mapping unter neuem Namen anlegen", MsgBoxStyle.AbortRetryIgnore + MsgBoxStyle.OkCancel + MsgBoxStyle.Information, Strings.AppDesigner_Title & " - Mapping laden")
                                    If (t_load_as = MsgBoxResult.Yes) Then
                                        'override mapping
                                        Try
                                            _logger.Debug("try loading mapping from json")
                                            ' Errors during the in-place copy are logged and
                                            ' reported here instead of reaching the outer
                                            ' handler's generic message.
                                            OverrideMapping(t_mapping_exists, t_load_mapping, True)
                                        Catch ex As Exception
                                            _logger.Error("Exception while loading mapping from json", ex)
                                            MsgBox("Fehler beim Laden der Mapping-Datei!", MsgBoxStyle.Critical, "Mapping laden")
                                        End Try

                                    ElseIf (t_load_as = MsgBoxResult.No) Then
                                        'new mapping
                                        AddNewMapping(t_load_mapping, True)
                                    End If
                                Else
                                    ' A mapping with no existing match gets an empty Id and is
                                    ' bound to the current app's Id before being selected and
                                    ' added.
                                    t_load_mapping.IsChanged = True
                                    t_load_mapping.Id = Guid.Empty
                                    t_load_mapping.AppId = Me.App.Id.Value
                                    Me.Mapping = t_load_mapping
                                    configControlNew.AddMapping(Me.Mapping, True)
                                End If
                            End If
                        Catch ex As Exception
                            MsgBox("Fehler beim Öffnen der Mapping-Datei!", MsgBoxStyle.Critical, Strings.AppDesigner_Title & " - Mapping laden")
                        End Try
                    End If


                Case DesignModeEnum.DataListMappingEditor
                    dialogOpenFileApp.Filter = "Json-Datei (*.json)|*.json"
                    dialogOpenFileApp.DefaultExt = ".json"
                    dialogOpenFileApp.Title = "Mapping laden"
                    Dim result As System.Windows.Forms.DialogResult = dialogOpenFileApp.ShowDialog()
                    If result = System.Windows.Forms.DialogResult.OK Then
                        If (Not (dialogOpenFileApp.FileName.ToLower.EndsWith(dialogOpenFileApp.DefaultExt))) Then
                            Return
                        End If
                        Try
                            Dim t_json As String
                            t_json = System.IO.File.ReadAllText(dialogOpenFileApp.FileName)
                            Dim t_load_mapping As Mapping
                            t_load_mapping = MappingService.FromJson(t_json)
                            If (Not (t_load_mapping) Is Nothing) Then
                                ' Only mappings whose MappingType is DataList are accepted in this
                                ' mode.
                                If (Not (t_load_mapping.MappingType = MappingTypes.DataList)) Then
                                    MsgBox("Die gewählte Datei enthält keine Listen-Mapping-Definition.", MsgBoxStyle.Critical, Strings.AppDesigner_Title & " - Mapping laden")
                                    Return
                                End If

                                If (Not (Me.DataList.Mapping) Is Nothing) Then
                                    ' On Yes the loaded content is copied into Me.Mapping in
                                    ' place; on No nothing changes.
                                    If (MsgBox("Es existiert bereits ein Listen-Mapping. Möchten Sie das bestehende Listen-Mapping überschreiben?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, Strings.AppDesigner_Title & " - Mapping laden") = MsgBoxResult.Yes) Then
                                        OverrideMapping(Me.Mapping, t_load_mapping, True)
                                    End If
                                Else
                                    ' With no list mapping yet, the loaded one gets an empty Id
                                    ' and the current data list's Id before being selected and
                                    ' added.
                                    t_load_mapping.IsChanged = True
                                    t_load_mapping.Id = Guid.Empty
                                    t_load_mapping.DataListMapping.DataListId = Me.DataList.Id
                                    Me.Mapping = t_load_mapping
                                    configControlNew.AddMapping(Me.Mapping, True)
                                End If
                            End If
                        Catch ex As Exception
                            MsgBox("Fehler beim Öffnen der Mapping-Datei!", MsgBoxStyle.Critical, Strings.AppDesigner_Title & " - Mapping laden")
                        End Try
                    End If
            End Select
        End Using
        ' Marks the routed command as handled. This is reached after a cancelled dialog, a
        ' completed load or a caught error.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Copies the content of mapping into t_mapping in place, keeping t_mapping's own Id and AppId,
    ''' then reselects it when asked to or when the current mapping has the source's Id. The
    ''' collections are cleared and refilled rather than replaced, so references to t_mapping and
    ''' its collection objects stay valid.
    ''' </summary>
    Private Sub OverrideMapping(t_mapping As IMapping, mapping As IMapping, select_current As Boolean)
        ' Taken before any copying; it compares the current mapping with the source mapping's Id,
        ' not the target's.
        Dim is_current As Boolean = (Not (Me.Mapping) Is Nothing AndAlso Me.Mapping.Id = mapping.Id)

#Region "override mapping BEGIN"
        t_mapping.AppName = mapping.AppName
        t_mapping.MappingType = mapping.MappingType
        t_mapping.XmlVersion = mapping.XmlVersion
        t_mapping.ModifiedAt = DateTime.Now
        t_mapping.Name = mapping.Name
        t_mapping.IsEnabled = mapping.IsEnabled
        t_mapping.Database.ConnectionString = mapping.Database.ConnectionString

        t_mapping.MapItems.Clear()
        For Each c_item In mapping.MapItems
            t_mapping.MapItems.Add(c_item)
        Next
        t_mapping.Relations.Clear()
        For Each c_relation In mapping.Relations
            t_mapping.Relations.Add(c_relation)
        Next
        t_mapping.Tables.Clear()
        For Each c_table In mapping.Tables
            t_mapping.Tables.Add(c_table)
        Next
        t_mapping.UserMappings.Clear()
        For Each c_user_mapping In mapping.UserMappings
            t_mapping.UserMappings.Add(c_user_mapping)
        Next
        t_mapping.StateMappings.Clear()
        For Each c_state_mapping In mapping.StateMappings
            t_mapping.StateMappings.Add(c_state_mapping)
        Next
        ' A target without a TaskMapping gets a new one only when the source is a task mapping.
        ' When the source has no TaskMapping, the target's existing one is left as it was.
        If (mapping.IsTaskMapping AndAlso t_mapping.TaskMapping Is Nothing) Then
            t_mapping.TaskMapping = New TaskMapping
        End If
        If (Not (t_mapping.TaskMapping) Is Nothing AndAlso Not (mapping.TaskMapping) Is Nothing) Then
            t_mapping.TaskMapping.AppNameField = mapping.TaskMapping.AppNameField
            t_mapping.TaskMapping.AppNameValue = mapping.TaskMapping.AppNameValue
            t_mapping.TaskMapping.Table = mapping.TaskMapping.Table
            t_mapping.TaskMapping.TaskIdField = mapping.TaskMapping.TaskIdField
            t_mapping.TaskMapping.DoneItems.Clear()
            For Each c_done_item In mapping.TaskMapping.DoneItems
                t_mapping.TaskMapping.DoneItems.Add(c_done_item)
            Next
            t_mapping.TaskMapping.TaskProperties.Clear()
            For Each c_task_property In mapping.TaskMapping.TaskProperties
                t_mapping.TaskMapping.TaskProperties.Add(c_task_property)
            Next
        End If
        ' List settings are copied only when both sides already have a DataListMapping; none is
        ' created here. The hash is reset instead of being copied.
        If (Not (t_mapping.DataListMapping) Is Nothing AndAlso Not (mapping.DataListMapping) Is Nothing) Then
            t_mapping.DataListMapping.DataListHash = ""
            t_mapping.DataListMapping.DataListTable = mapping.DataListMapping.DataListTable
            t_mapping.DataListMapping.DefaultValueColumn = mapping.DataListMapping.DefaultValueColumn
            t_mapping.DataListMapping.DisplayMemberColumn = mapping.DataListMapping.DisplayMemberColumn
            t_mapping.DataListMapping.ValueColumn = mapping.DataListMapping.ValueColumn
            t_mapping.DataListMapping.WhereClause = mapping.DataListMapping.WhereClause
            t_mapping.DataListMapping.SortationOrderColumn = mapping.DataListMapping.SortationOrderColumn
        End If
        ' Any exception from these connection string assignments is ignored, so the override
        ' counts as done either way.
        Try
            t_mapping.Database.ConnectionString = mapping.Database.ConnectionString
            'Ursache des Wechselns Immer-Nie bei ConnectionString
            mapping.Database.ConnectionString = mapping.Database.ConnectionString
        Catch ex As Exception
        End Try
#End Region 'override mapping END

        ' Assigning Nothing first means the second assignment always switches from no mapping to
        ' the target, even when the target already is Me.Mapping. DirectCast throws if the target
        ' is not of the concrete Mapping type.
        If (select_current OrElse is_current) Then
            Me.Mapping = Nothing
            Me.Mapping = DirectCast(t_mapping, Mapping)
        End If
    End Sub


    ''' <summary>
    ''' Prepares mapping as a new entry of the current app: empty Id, a name unique among
    ''' App.Mappings, IsChanged set and AppId taken from Me.App. Then it hands the mapping to
    ''' configControlNew.
    ''' </summary>
    Private Sub AddNewMapping(mapping As IMapping, select_current As Boolean)
        mapping.Id = Guid.Empty
        ' Example: when "Orders" exists, the name becomes "Orders (Kopie)". When that exists too,
        ' a day.month.year hour:minute:second timestamp is appended. A name that was unique to
        ' begin with passes both checks unchanged.
        Dim mapping_name_exists = (From c_mapping_exists In App.Mappings Where (c_mapping_exists.Name = mapping.Name)).FirstOrDefault
        If (Not (mapping_name_exists) Is Nothing) Then
            mapping.Name &= " (Kopie)"
        End If
        Dim mapping_name_exists2 = (From c_mapping_exists In App.Mappings Where (c_mapping_exists.Name = mapping.Name)).FirstOrDefault
        If (Not (mapping_name_exists2) Is Nothing) Then
            mapping.Name &= " " & DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss")
        End If
        mapping.IsChanged = True
        mapping.AppId = Me.App.Id.Value

        ' The mapping is selected before it is added, and the same flag tells configControlNew
        ' whether to select it.
        If (select_current) Then
            Me.Mapping = DirectCast(mapping, Mapping)
        End If
        configControlNew.AddMapping(DirectCast(mapping, Mapping), select_current)
    End Sub

    ''' <summary>
    ''' Decides whether the load command is available. Design and Transformer need an app, Mapping
    ''' needs both an app and a mapping, and DataListMappingEditor needs a data list. In any other
    ''' mode CanExecute keeps its default of False.
    ''' </summary>
    Private Sub CommandBinding_CanExecute_Local(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Select Case DesignMode
            Case DesignModeEnum.Design, DesignModeEnum.Transformer
                e.CanExecute = (Not (Me.App) Is Nothing)
            Case DesignModeEnum.Mapping
                e.CanExecute = (Not (Me.App) Is Nothing AndAlso Not (Me.Mapping) Is Nothing)
            Case DesignModeEnum.DataListMappingEditor
                e.CanExecute = (Not (Me.DataList) Is Nothing)
        End Select
        e.Handled = True
    End Sub
#End Region 'Methods BEGIN - Events Alle Ribbons

End Class
