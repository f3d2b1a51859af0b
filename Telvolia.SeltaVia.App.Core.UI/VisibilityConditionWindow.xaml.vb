' Lets the user edit the visibility rules of one form control, in one of three modes: normal
' visibility, visibility in reports, or visibility of report table entries. Init picks or creates
' the condition object for the mode, collects the candidate source controls, and hooks every rule,
' existing or added later, so that changing its Source or Operator rebuilds its operator list,
' source type and value lists through HandleSourceChange and HandleOperatorChange. The
' mode-dependent texts, the link radio options and the title are bound through PropertyChanged and
' refreshed whenever mode, condition or element change. On closing, the user must confirm if any
' rule still lacks a Source.
Imports System.ComponentModel
Imports Telvolia.SeltaVia.App.Core.Model
Imports DalnoFen.Models
Imports DalnoFen.Types
Imports log4net
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class VisibilityConditionWindow
    Implements INotifyPropertyChanged

    Private Shared _logger As ILog = LogManager.GetLogger(GetType(VisibilityConditionWindow))

    Public Shared CommandClose As New RoutedCommand

#Region " Properties "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private _condition As DalnoFen.Interfaces.BriteNex.IVisibilityCondition = Nothing
    ''' <summary>
    ''' Setting this only notifies Condition itself; Init assigns it before Element, so the
    ''' IsLinkAnd and IsLinkOr notifications from the Element setter already read the new condition.
    ''' </summary>
    Public Property Condition As DalnoFen.Interfaces.BriteNex.IVisibilityCondition
        Get
            Return _condition
        End Get
        Set(value As DalnoFen.Interfaces.BriteNex.IVisibilityCondition)
            _condition = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Condition)))
        End Set
    End Property

    Private _mode As Definitions.VisibilityConditionModeEnum = Definitions.VisibilityConditionModeEnum.default
    ''' <summary>
    ''' The setter notifies only on a real change, and then also for every text that depends on the
    ''' mode. Since the field starts at default, Init in default mode raises nothing here.
    ''' </summary>
    Private Property VisibilityConditionMode As Definitions.VisibilityConditionModeEnum
        Get
            Return _mode
        End Get
        Set(value As Definitions.VisibilityConditionModeEnum)
            If _mode <> value Then
                _mode = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(VisibilityConditionMode)))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(DefText1)))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(DefText2)))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MsgText)))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WindowTitle)))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Mode-dependent sentence fragment; report mode and report_table_row each have their own text,
    ''' and every other mode falls back to the plain wording.
    ''' </summary>
    Public ReadOnly Property DefText1 As String
        Get
            Select Case VisibilityConditionMode
                Case Definitions.VisibilityConditionModeEnum.report
                    Return "nach denen der aktuelle Baustein in den Reports"
                Case Definitions.VisibilityConditionModeEnum.report_table_row
                    Return "nach denen ein Eintrag in den Reports"
                Case Else
                    Return "nach denen der aktuelle Baustein"
            End Select
        End Get
    End Property
    Public ReadOnly Property DefText2 As String
        Get
            Select Case VisibilityConditionMode
                Case Definitions.VisibilityConditionModeEnum.report_table_row
                    Return "entsprechende Eintrag"
                Case Else
                    Return "aktuelle Baustein"
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Besides feeding WindowTitle, this text is also the caption of the confirmation box in
    ''' StopClosing.
    ''' </summary>
    Private ReadOnly Property MsgText As String
        Get
            Select Case VisibilityConditionMode
                Case Definitions.VisibilityConditionModeEnum.report
                    Return "Optionale Regeln für die Sichtbarkeit in Reports"
                Case Definitions.VisibilityConditionModeEnum.report_table_row
                    Return "Optionale Regeln für die Sichtbarkeit von Einträgen in Reports"
                Case Else
                    Return "Optionale Regeln für die Sichtbarkeit"
            End Select
        End Get
    End Property
    ''' <summary>
    ''' The name part starts with Element.Label, is replaced by the header title for groups that
    ''' have one, and falls back to InputFieldName when still blank. Example: a group with Label "A"
    ''' and HeaderTitle "B" gives "B". With no Element the title is MsgText followed by " - ".
    ''' </summary>
    Public ReadOnly Property WindowTitle As String
        Get
            Dim t As String = ""
            If Element IsNot Nothing Then
                If Not String.IsNullOrWhiteSpace(Element.Label) Then
                    t = Element.Label
                End If
                ' The cast requires group elements to be FormControlDesigner instances, otherwise
                ' it throws InvalidCastException.
                If Element.Type = DalnoFen.Types.FormControlType.group AndAlso Not String.IsNullOrWhiteSpace(CType(Element, FormControlDesigner).HeaderTitle) Then
                    t = CType(Element, FormControlDesigner).HeaderTitle
                End If
                If String.IsNullOrWhiteSpace(t) Then
                    t = Element.InputFieldName
                End If
            End If
            Select Case VisibilityConditionMode
                Case Definitions.VisibilityConditionModeEnum.report
                    Return MsgText & " - " & t
                Case Definitions.VisibilityConditionModeEnum.report_table_row
                    Return MsgText & " - " & t
                Case Else
                    Return MsgText & " - " & t
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Holds a fresh designer until Init replaces it with the real app.
    ''' </summary>
    Dim _app As New WorkflowAppDesigner
    Public Property App As WorkflowAppDesigner
        Get
            Return _app
        End Get
        Set(value As WorkflowAppDesigner)
            _app = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(App)))
        End Set
    End Property
    Dim _element As DalnoFen.Interfaces.BriteNex.IFormControl
    ''' <summary>
    ''' IsLinkAnd, IsLinkOr and WindowTitle are derived from Condition and Element, so their
    ''' bindings are refreshed here as well.
    ''' </summary>
    Public Property Element As DalnoFen.Interfaces.BriteNex.IFormControl
        Get
            Return _element
        End Get
        Set(value As DalnoFen.Interfaces.BriteNex.IFormControl)
            _element = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Element)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsLinkAnd)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsLinkOr)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WindowTitle)))
        End Set
    End Property
    ''' <summary>
    ''' Radio-style pair with IsLinkOr: assigning False does nothing, and assigning True writes
    ''' Condition.Link and notifies both properties so the other option's binding clears. Without a
    ''' condition the getter reports False.
    ''' </summary>
    Public Property IsLinkAnd As Boolean
        Get
            Return If(Condition Is Nothing, False, Condition.Link = LinkTypeEnum.and)
        End Get
        Set(value As Boolean)
            If value Then
                Condition.Link = LinkTypeEnum.and
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsLinkAnd)))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsLinkOr)))
            End If
        End Set
    End Property
    Public Property IsLinkOr As Boolean
        Get
            Return If(Condition Is Nothing, False, Condition.Link = LinkTypeEnum.or)
        End Get
        Set(value As Boolean)
            If value Then
                Condition.Link = LinkTypeEnum.or
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsLinkAnd)))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsLinkOr)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Filled by Init with the controls a rule may use as its Source; every lookup by
    ''' InputFieldName in this class searches this list.
    ''' </summary>
    Dim _form_controls As New List(Of FormControlDesigner)
    Public ReadOnly Property FormControls() As IEnumerable(Of FormControlDesigner)
        Get
            Return _form_controls
        End Get
    End Property
    ''' <summary>
    ''' Builds new OperatorItem objects on every call, in the order Enum.GetValues returns them,
    ''' which is ascending numeric value. HandleSourceChange removes entries by index, so those
    ''' indexes depend on that order. An enum member without a case here keeps no Text.
    ''' </summary>
    Public ReadOnly Property Operators() As IEnumerable(Of OperatorItem)
        Get
            Dim _ops = New List(Of OperatorItem)
            For Each be As OperatorTypeEnum In [Enum].GetValues(GetType(OperatorTypeEnum))
                Dim _op = New OperatorItem With {
                        .Value = be
                    }
                Select Case be
                    Case OperatorTypeEnum.equals
                        _op.Text = "="
                    Case OperatorTypeEnum.greater
                        _op.Text = ">"
                    Case OperatorTypeEnum.GREATEROREQUAL
                        _op.Text = ">="
                    Case OperatorTypeEnum.less
                        _op.Text = "<"
                    Case OperatorTypeEnum.LESSOREQUAL
                        _op.Text = "<="
                    Case OperatorTypeEnum.NOTEQUALS
                        _op.Text = "<>"
                    Case OperatorTypeEnum.TRUE
                        _op.Text = "Aktiv"
                    Case OperatorTypeEnum.FALSE
                        _op.Text = "Nicht aktiv"
                    Case OperatorTypeEnum.STARTSWITH
                        _op.Text = "Beginnt mit"
                    Case OperatorTypeEnum.ENDSWITH
                        _op.Text = "Endet mit"
                    Case OperatorTypeEnum.CONTAINS
                        _op.Text = "Enthält"
                    Case OperatorTypeEnum.NOTSTARTSWITH
                        _op.Text = "Beginnt nicht mit"
                    Case OperatorTypeEnum.NOTENDSWITH
                        _op.Text = "Endet nicht mit"
                    Case OperatorTypeEnum.NOTCONTAINS
                        _op.Text = "Enthält nicht"
                    Case OperatorTypeEnum.LENGTHEQUALS
                        _op.Text = "Zeichenanzahl ="
                    Case OperatorTypeEnum.LENGTHNOTEQUALS
                        _op.Text = "Zeichenanzahl <>"
                    Case OperatorTypeEnum.LENGTHGREATER
                        _op.Text = "Zeichenanzahl >"
                    Case OperatorTypeEnum.LENGTHLESS
                        _op.Text = "Zeichenanzahl <"
                    Case OperatorTypeEnum.VISIBLE
                        _op.Text = "Sichtbar"
                End Select
                _ops.Add(_op)
            Next
            Return _ops
        End Get
    End Property

#End Region

#Region " Ctor "
    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region " Methods, Events & EventHandlers "
    ''' <summary>
    ''' Order matters: the mode comes first for the texts and the checkbox, then Condition before
    ''' Element, then the candidate list, and only then the rule hooks that read that list.
    ''' </summary>
    Public Sub Init(app As WorkflowAppDesigner, element As DalnoFen.Interfaces.BriteNex.IFormControl, mode As Definitions.VisibilityConditionModeEnum)
        Me.VisibilityConditionMode = mode
        ' The chkUIOnly checkbox only applies to normal visibility, so it is collapsed in both
        ' report modes.
        chkUIOnly.Visibility = IIf(mode = Definitions.VisibilityConditionModeEnum.default, Visibility.Visible, Visibility.Collapsed)
        ' Needed later to decide whether sibling controls inside a repeat are offered as sources;
        ' the cast requires element to be a FormControlDesigner.
        Dim is_control_inside_repeat As Boolean = CType(element, FormControlDesigner).IsControlInsideRepeat(app.Pages, False)
        ' Snapshot taken before the setup below changes model objects, so that a clean app can be
        ' marked clean again at the end.
        Dim has_unsaved_changes = app.HasUnsavedChanges


        Select Case mode
            Case Definitions.VisibilityConditionModeEnum.report
                ' Report conditions are created on demand and stored on the element, so edits made
                ' in this window end up on the element.
                If (element.ReportVisibilityCondition Is Nothing) Then
                    element.ReportVisibilityCondition = New VisibilityCondition()
                End If
                Me.Condition = element.ReportVisibilityCondition
            Case Definitions.VisibilityConditionModeEnum.report_table_row
                If (element.ReportItemVisibilityCondition Is Nothing) Then
                    element.ReportItemVisibilityCondition = New VisibilityCondition()
                End If
                Me.Condition = element.ReportItemVisibilityCondition
            Case Else
                ' Normal mode edits the element's existing VisibilityCondition as it is; no object
                ' is created here.
                Me.Condition = element.VisibilityCondition
        End Select
        Me.App = app
        Me.Element = element
        Dim sw As New Stopwatch
        sw.Start()
        ' For table entries the candidates are the element's own non-System child controls,
        ' excluding the element itself.
        If mode = Definitions.VisibilityConditionModeEnum.report_table_row Then
            For Each f As FormControlDesigner In element.FormControls.
                Where(Function(a As FormControlDesigner) a.Category <> CategoryTypeEnum.System)
                If Not f.Id = element.Id Then
                    _form_controls.Add(f)
                End If
            Next
        Else
            ' Otherwise every page's top-level content is searched, and each of its non-System
            ' children except the element itself becomes a candidate.
            For Each p As DalnoFen.Interfaces.BriteNex.IPage In app.Pages
                For Each c As DalnoFen.Interfaces.BriteNex.IFormControl In p.Content
                    For Each f As FormControlDesigner In c.FormControls.
                        Where(Function(a As FormControlDesigner) a.Category <> CategoryTypeEnum.System)
                        If Not f.Id = element.Id Then
                            _form_controls.Add(f)
                            If f.Type = FormControlType.repeat Then
                                If is_control_inside_repeat Then
                                    ' The repeat's own children are added only when the element is
                                    ' a direct child of that repeat. Example: an element inside
                                    ' repeat R makes R's other children selectable, but the
                                    ' children of other repeats stay hidden.
                                    If f.FormControls.Where(Function(a) a.Id = element.Id).FirstOrDefault() IsNot Nothing Then
                                        For Each child As FormControlDesigner In f.FormControls
                                            If Not child.Id = element.Id Then
                                                _form_controls.Add(child)
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
            Next
        End If
        sw.Stop()

        sw.Start()
        ' A copy of the candidates, shared as FormControls by every rule, including rules added
        ' later through the collection hook.
        Dim tmp = FormControls.ToList
        sw.Stop()
        ' Each existing rule has a stale Source cleared, its lists rebuilt and only then gets its
        ' handler. Any change notifications raised by this setup therefore happen before the
        ' handler is attached and do not reach it.
        For Each c As Model.Condition In Condition.Conditions
            If Not String.IsNullOrWhiteSpace(c.Source) Then
                ' A Source names a control by InputFieldName; a name that matches no candidate is
                ' blanked, which StopClosing later reports as incomplete.
                If _form_controls.FirstOrDefault(Function(f) f.InputFieldName = c.Source) Is Nothing Then
                    c.Source = ""
                End If
            End If
            c.FormControls = tmp
            HandleSourceChange(c)
            AddHandler c.PropertyChanged,
                Sub(ss, ee)
                    If ee.PropertyName = "Source" Then
                        HandleSourceChange(CType(ss, Model.Condition))
                    End If
                    If ee.PropertyName = "Operator" Then
                        HandleOperatorChange(CType(ss, Model.Condition))
                    End If
                End Sub
        Next
        ' Restores the clean flag only when the app was clean before Init, so changes that were
        ' already pending are kept.
        If Not has_unsaved_changes Then
            app.HasUnsavedChanges = False
        End If
        ' Requires Conditions to be an ObservableCollection of ICondition. Only Add actions are
        ' handled, and only the first new item, which matches Button_Click_Add adding one rule at
        ' a time.
        AddHandler CType(Condition.Conditions, ObjectModel.ObservableCollection(Of DalnoFen.Interfaces.BriteNex.ICondition)).CollectionChanged,
            Sub(s As Object, e As Specialized.NotifyCollectionChangedEventArgs)
                If e.Action = Specialized.NotifyCollectionChangedAction.Add Then
                    ' Late-bound assignment on the Object item, giving the new rule the same
                    ' candidate list as the existing ones.
                    e.NewItems(0).FormControls = tmp
                    HandleSourceChange(DirectCast(e.NewItems(0), Model.Condition))
                    AddHandler DirectCast(e.NewItems(0), Model.Condition).PropertyChanged,
                        Sub(ss, ee)
                            If ee.PropertyName = "Source" Then
                                HandleSourceChange(CType(ss, Model.Condition))
                            End If
                            If ee.PropertyName = "Operator" Then
                                HandleOperatorChange(CType(ss, Model.Condition))
                            End If
                        End Sub
                End If
            End Sub
    End Sub

    ''' <summary>
    ''' The four length operators compare a character count, so the source type is forced to text.
    ''' Any other operator restores the type of the source control, or default when no candidate
    ''' matches the Source.
    ''' </summary>
    Private Sub HandleOperatorChange(condition As Model.Condition)
        If condition.Operator = OperatorTypeEnum.LENGTHEQUALS OrElse condition.Operator = OperatorTypeEnum.LENGTHGREATER OrElse condition.Operator = OperatorTypeEnum.LENGTHLESS OrElse condition.Operator = OperatorTypeEnum.LENGTHNOTEQUALS Then
            condition.SourceType = Definitions.ConditionSourceTypeEnum.text
        Else
            condition.SourceType = GetSourceType(FormControls.FirstOrDefault(Function(f) f.InputFieldName = condition.Source))
        End If
    End Sub
    ''' <summary>
    ''' Maps a control to the value kind its rules compare. Nothing gives default. A DateTime
    ''' control whose Mode matches none of the three cases leaves the function without Return, which
    ''' yields the enum's zero value.
    ''' </summary>
    Private Function GetSourceType(element As FormControlDesigner) As Definitions.ConditionSourceTypeEnum
        If element Is Nothing Then
            Return Definitions.ConditionSourceTypeEnum.default
        Else
            Select Case element.Type
                Case DalnoFen.Types.FormControlType.DateTime
                    Select Case element.Mode
                        Case DalnoFen.Types.TimeMode.Time
                            Return Definitions.ConditionSourceTypeEnum.time
                        Case DalnoFen.Types.TimeMode.Date
                            Return Definitions.ConditionSourceTypeEnum.date_
                        Case DalnoFen.Types.TimeMode.DateTime
                            Return Definitions.ConditionSourceTypeEnum.date_time
                    End Select
                ' These control types are compared as text.
                Case DalnoFen.Types.FormControlType.Formula,
                    DalnoFen.Types.FormControlType.slider,
                    DalnoFen.Types.FormControlType.repeat,
                    DalnoFen.Types.FormControlType.StarRating
                    Return Definitions.ConditionSourceTypeEnum.text
                ' Choice-type controls are compared as numbers.
                Case DalnoFen.Types.FormControlType.RadioButton,
                    DalnoFen.Types.FormControlType.checkbox,
                    DalnoFen.Types.FormControlType.Options,
                    DalnoFen.Types.FormControlType.Options,
                    DalnoFen.Types.FormControlType.RatingScale,
                    DalnoFen.Types.FormControlType.button
                    Return Definitions.ConditionSourceTypeEnum.number
                Case DalnoFen.Types.FormControlType.Textbox,
                    DalnoFen.Types.FormControlType.Textbox
                    ' A textbox's value kind depends on its TextMode; any unlisted mode gives
                    ' default.
                    Select Case element.TextMode
                        Case DalnoFen.Types.TextboxMode.IsUrl,
                             DalnoFen.Types.TextboxMode.IsSingleLine
                            Return Definitions.ConditionSourceTypeEnum.text
                        Case DalnoFen.Types.TextboxMode.IsMultiLine
                            Return Definitions.ConditionSourceTypeEnum.multiline
                        Case DalnoFen.Types.TextboxMode.IsNumeric
                            Return Definitions.ConditionSourceTypeEnum.numeric
                        Case Else
                            Return Definitions.ConditionSourceTypeEnum.default
                    End Select
                Case Else
                    Return Definitions.ConditionSourceTypeEnum.default
            End Select
        End If
    End Function
    ''' <summary>
    ''' Remembers the current operator, finds the source control, then replaces the allowed
    ''' operators, the source type and the value dictionaries. Finally it restores the operator, or
    ''' falls back to the first allowed one. Example: a CONTAINS rule switched to a checkbox source
    ''' only allows equals, NOTEQUALS and VISIBLE, so it becomes equals.
    ''' </summary>
    Private Sub HandleSourceChange(condition As Model.Condition)
        Dim Op As OperatorTypeEnum = condition.Operator
        Dim element = FormControls.FirstOrDefault(Function(f) f.InputFieldName = condition.Source)
        If element IsNot Nothing Then
            Select Case element.Type
                ' Checkboxes and buttons allow only equality, inequality and visibility tests.
                Case FormControlType.checkbox, FormControlType.button
                    Dim ops = New List(Of OperatorItem)
                    ops.Add(Operators.FirstOrDefault(Function(o) o.Value = OperatorTypeEnum.equals))
                    ops.Add(Operators.FirstOrDefault(Function(o) o.Value = OperatorTypeEnum.NOTEQUALS))
                    ops.Add(Operators.FirstOrDefault(Function(o) o.Value = OperatorTypeEnum.VISIBLE))
                    condition.Operators = ops
                ' Radio buttons allow only the active and inactive tests plus visibility.
                Case FormControlType.RadioButton
                    Dim ops = New List(Of OperatorItem)
                    ops.Add(Operators.FirstOrDefault(Function(o) o.Value = OperatorTypeEnum.TRUE))
                    ops.Add(Operators.FirstOrDefault(Function(o) o.Value = OperatorTypeEnum.FALSE))
                    ops.Add(Operators.FirstOrDefault(Function(o) o.Value = OperatorTypeEnum.VISIBLE))
                    condition.Operators = ops
                Case FormControlType.Textbox, FormControlType.Textbox
                    ' URL, single-line and multi-line textboxes get the full list minus a block;
                    ' every other TextMode gets the explicit list of equality, text and length
                    ' operators below.
                    If element.TextMode = TextboxMode.IsUrl OrElse element.TextMode = TextboxMode.IsSingleLine OrElse element.TextMode = TextboxMode.IsMultiLine Then
                        Dim ops = Operators.ToList
                        ' Drops nine consecutive entries starting at index 6 of the enum-ordered
                        ' list; for example, a 19-entry list keeps indexes 0–5 and 15–18.
                        ops.RemoveRange(6, 9)
                        condition.Operators = ops
                    Else
                        Dim ops = New List(Of OperatorItem)
                        ops.Add(Operators.FirstOrDefault(Function(o) o.Value = OperatorTypeEnum.equals))
                        ops.Add(Operators.FirstOrDefault(Function(o) o.Value = OperatorTypeEnum.NOTEQUALS))
                        ops.Add(Operators.FirstOrDefault(Function(o) o.Value = OperatorTypeEnum.CONTAINS))
                        ops.Add(Operators.FirstOrDefault(Function(o) o.Value = OperatorTypeEnum.NOTCONTAINS))
                        ops.Add(Operators.FirstOrDefault(Function(o) o.Value = OperatorTypeEnum.STARTSWITH))
                        ops.Add(Operators.FirstOrDefault(Function(o) o.Value = OperatorTypeEnum.NOTSTARTSWITH))
                        ops.Add(Operators.FirstOrDefault(Function(o) o.Value = OperatorTypeEnum.ENDSWITH))
                        ops.Add(Operators.FirstOrDefault(Function(o) o.Value = OperatorTypeEnum.NOTENDSWITH))
                        ops.Add(Operators.FirstOrDefault(Function(o) o.Value = OperatorTypeEnum.LENGTHEQUALS))
                        ops.Add(Operators.FirstOrDefault(Function(o) o.Value = OperatorTypeEnum.LENGTHNOTEQUALS))
                        ops.Add(Operators.FirstOrDefault(Function(o) o.Value = OperatorTypeEnum.LENGTHGREATER))
                        ops.Add(Operators.FirstOrDefault(Function(o) o.Value = OperatorTypeEnum.LENGTHLESS))
                        ops.Add(Operators.FirstOrDefault(Function(o) o.Value = OperatorTypeEnum.VISIBLE))
                        condition.Operators = ops
                    End If
                Case Else
                    ' The higher indexes are removed first, so the later RemoveRange(6, 2) still
                    ' hits the original positions 6 and 7. Example: a 19-entry list for a slider
                    ' loses indexes 14–18 and then 6–7, keeping 12 entries, the original 0–5 and
                    ' 8–13.
                    Dim ops = Operators.ToList
                    If element.Type = FormControlType.File OrElse element.Type = FormControlType.Formula OrElse element.Type = FormControlType.slider OrElse element.Type = FormControlType.RatingScale _
                        OrElse element.Type = FormControlType.StarRating OrElse element.Type = FormControlType.DateTime Then
                        ops.RemoveRange(14, 5)
                    Else
                        ops.RemoveAt(14)
                    End If
                    ops.RemoveRange(6, 2)
                    condition.Operators = ops
            End Select

            ' Set from the control even when a length operator is selected; HandleOperatorChange
            ' is what switches a length operator to text.
            condition.SourceType = GetSourceType(element)
            ' Both dictionaries map display text to stored value. For control values both are
            ' Content, and ContainsKey skips repeated contents so each appears once.
            Dim Value_Texts As New Dictionary(Of String, String)
            Dim Custom_Values As New Dictionary(Of String, String)
            If element.Values.Any Then
                For Each v In element.Values
                    If element.Type = FormControlType.Options OrElse element.Type = FormControlType.Options Then
                        If Not Value_Texts.ContainsKey(v.Content) Then
                            Value_Texts.Add(v.Content, v.Content)
                        End If
                    ElseIf element.Type = FormControlType.RatingScale Then
                        ' Rating scale values whose Target is "Rows" go to CustomValues; all
                        ' others go to Values.
                        If v.Target = "Rows" Then
                            If Not Custom_Values.ContainsKey(v.Content) Then
                                Custom_Values.Add(v.Content, v.Content)
                            End If
                        Else
                            If Not Value_Texts.ContainsKey(v.Content) Then
                                Value_Texts.Add(v.Content, v.Content)
                            End If
                        End If
                    Else
                        If Not Value_Texts.ContainsKey(v.Content) Then
                            Value_Texts.Add(v.Content, v.Content)
                        End If
                    End If
                Next
            Else
                ' Checkboxes and buttons without defined values get two fixed choices stored as
                ' "True" and "False"; other types without values get empty dictionaries.
                If element.Type = FormControlType.checkbox OrElse element.Type = FormControlType.button Then
                    Value_Texts.Add("Vorhanden", "True")
                    Value_Texts.Add("Nicht vorhanden", "False")
                End If
            End If
            condition.Values = Value_Texts
            condition.CustomValues = Custom_Values
        Else
            ' A blank or unknown Source allows every operator and offers no predefined values.
            condition.Operators = Operators.ToList
            condition.SourceType = Definitions.ConditionSourceTypeEnum.default
            condition.Values = New Dictionary(Of String, String)
            condition.CustomValues = New Dictionary(Of String, String)
        End If
        ' Assigned again after Operators was replaced, so the rule keeps its operator whenever the
        ' new list still contains it.
        condition.Operator = Op
        If Not condition.Operators.Where(Function(f) f.Value = Op).Any Then
            condition.Operator = condition.Operators.First.Value
        End If
    End Sub
    Private Sub Button_Click_Close(sender As Object, e As RoutedEventArgs)
        Close()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' New rules start with equals; adding one fires the CollectionChanged hook from Init, which
    ''' gives it the candidate list and operator lists and attaches its handler. Any exception is
    ''' shown in a message box and the event stays unhandled.
    ''' </summary>
    Private Sub Button_Click_Add(sender As Object, e As RoutedEventArgs)
        Try
            Condition.Conditions.Add(New Model.Condition With {
                        .Operator = OperatorTypeEnum.equals
                    })
            e.Handled = True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub Button_Click_Del(sender As Object, e As RoutedEventArgs)
        Try
            ' Late-bound: the clicked button's DataContext is expected to be the rule of its row.
            ' Removing an item that is not in the collection leaves the collection unchanged.
            Condition.Conditions.Remove(sender.DataContext)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub ComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If e.AddedItems.Count Then
            Dim be = DirectCast(e.AddedItems(0), FormControlDesigner)

        End If
    End Sub

    ''' <summary>
    ''' Closing through the command is always allowed; the completeness check runs in the Closing
    ''' handler instead.
    ''' </summary>
    Private Sub CommandBinding_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub
    Private Sub CommandBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Close()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Covers every way of closing, so the button, the command and the title bar all go through
    ''' StopClosing.
    ''' </summary>
    Private Sub VisibilityConditionWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        e.Cancel = StopClosing()
    End Sub

    ''' <summary>
    ''' Returns True (cancel) only when some rule has a blank Source and the user answers No. With
    ''' no rules, or with every Source set, the window closes without a prompt.
    ''' </summary>
    Private Function StopClosing()
        If Condition.Conditions.Any(Function(c) String.IsNullOrWhiteSpace(c.Source)) Then
            Return MsgBox("Die Sichtbarkeitsregeln sind unvollständig!" & vbNewLine & "Möchten Sie trotzdem fortfahren?", vbYesNo Or vbQuestion, MsgText) = vbNo
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Marking the event handled stops any text that KeyInputHelper rejects for numeric mode from
    ''' reaching the TextBox.
    ''' </summary>
    Private Sub TextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        e.Handled = Not KeyInputHelper.IsAllowed(e.Text, DalnoFen.Types.TextboxMode.IsNumeric)
    End Sub

#End Region

End Class
