' Condition model that implements ICondition and raises PropertyChanged from its setters. The
' lists and dictionaries marked JsonIgnore are skipped by Newtonsoft.Json. Source, Value,
' Operator, VisibilityValues and the remaining public members are serialized by default. Some
' setters notify only on a real change and others on every assignment, so listeners must tolerate
' repeated notifications. Clone produces a new Condition with a fresh identity that carries over
' the source, source type, operator and the two lookup lists.
Imports System.ComponentModel
Imports Telvolia.SeltaVia.App.Core.Definitions
Imports DalnoFen.Interfaces.BriteNex
Imports Newtonsoft.Json

Public Class Condition
    Implements ICondition

    Public Property Source As String Implements ICondition.Source
        Get
            Return _source
        End Get
        Set(value As String)
            ' Nothing is ignored, so Source keeps its last string (initially empty) and never
            ' becomes Nothing through this setter. Any non-null assignment raises PropertyChanged,
            ' even when the text is unchanged.
            If value IsNot Nothing Then
                _source = value

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Source"))
            End If

        End Set
    End Property

    Private _source As String = ""

    Public Property Value As String Implements ICondition.Value
        Get
            Return _value
        End Get
        Set(value As String)
            ' Unlike Source, Nothing is stored here. The event fires on every assignment.
            _value = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
        End Set
    End Property

    Private _value As String = ""

    Public Property [Operator] As DalnoFen.Types.OperatorTypeEnum Implements ICondition.Operator
        Get
            Return _operator
        End Get
        Set(value As DalnoFen.Types.OperatorTypeEnum)
            _operator = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Operator"))
        End Set
    End Property

    Private _operator As DalnoFen.Types.OperatorTypeEnum = DalnoFen.Types.OperatorTypeEnum.EQUALS

    ''' <summary>
    ''' Not serialized, so a deserialized condition holds the empty list from the field initializer
    ''' until a caller assigns one.
    ''' </summary>
    <JsonIgnore>
    Public Property Operators As IEnumerable(Of OperatorItem)
        Get
            Return _operators
        End Get
        Set(value As IEnumerable(Of OperatorItem))
            _operators = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Operators"))
        End Set
    End Property

    Private _operators As New List(Of OperatorItem)

    <JsonIgnore>
    Public Property FormControls As IEnumerable(Of FormControlDesigner)
        Get
            Return _form_controls
        End Get
        Set(value As IEnumerable(Of FormControlDesigner))
            _form_controls = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FormControls"))
        End Set
    End Property

    Private _form_controls As New List(Of FormControlDesigner)

    <JsonIgnore>
    Public Property Values As Dictionary(Of String, String)
        Get
            Return _values
        End Get
        Set(value As Dictionary(Of String, String))
            _values = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Values"))
        End Set
    End Property

    Private _values As New Dictionary(Of String, String)

    Public Property VisibilityValues As Dictionary(Of String, String)
        Get
            Return _visibility_values
        End Get
        Set(value As Dictionary(Of String, String))
            _visibility_values = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("VisibilityValues"))
        End Set
    End Property

    ''' <summary>
    ''' The default choices map the labels Ja and Nein to the names of the TRUE and FALSE enum
    ''' members. For example, picking Ja yields the string "TRUE".
    ''' </summary>
    Private _visibility_values As Dictionary(Of String, String) = New Dictionary(Of String, String) From {{"Ja", DalnoFen.Types.OperatorTypeEnum.TRUE.ToString}, {"Nein", DalnoFen.Types.OperatorTypeEnum.FALSE.ToString}}

    <JsonIgnore>
    Public Property SourceType As ConditionSourceTypeEnum
        Get
            Return _source_type
        End Get
        Set(value As ConditionSourceTypeEnum)
            ' Notifies only on an actual change. Cloning a condition whose source type is still
            ' Default therefore raises no SourceType event on the copy.
            If value <> _source_type Then
                _source_type = value

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SourceType"))
            End If
        End Set
    End Property

    Private _source_type As ConditionSourceTypeEnum = ConditionSourceTypeEnum.Default

    <JsonIgnore>
    Public Property CustomValues As Dictionary(Of String, String)
        Get
            Return _custom_values
        End Get
        Set(value As Dictionary(Of String, String))
            _custom_values = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CustomValues"))
        End Set
    End Property

    Private _custom_values As New Dictionary(Of String, String)

    ''' <summary>
    ''' Returns a copy with a new Id and fresh timestamps from the constructor. FormControls and
    ''' Operators are copied into new lists that hold the same item references, but only when
    ''' non-empty; otherwise the copy keeps its own empty lists. Both must be non-null, because Any
    ''' is called on them. Value, Values, VisibilityValues, CustomValues, CustomData, CaseSensitive,
    ''' IsEnabled, ReferenceId and DeletedAt are not copied and stay at their defaults.
    ''' </summary>
    Public Function Clone() As Condition
        Dim copy As New Condition

        copy.Id = Guid.NewGuid

        If Me.FormControls.Any Then
            copy.FormControls = Me.FormControls.ToList
        End If

        copy.Operator = Me.Operator

        If Me.Operators.Any Then
            copy.Operators = Me.Operators.ToList
        End If

        copy.Source = Me.Source
        copy.SourceType = Me.SourceType

        Return copy
    End Function

    Sub New()
        ' Every new condition gets its own Guid, and ModifiedAt starts equal to CreatedAt.
        Me.Id = Guid.NewGuid
        Me.CreatedAt = DateTimeOffset.Now
        Me.ModifiedAt = CreatedAt
    End Sub


    ''' <summary>
    ''' These auto-implemented members raise no PropertyChanged when assigned.
    ''' </summary>
    Public Property CreatedAt As DateTimeOffset Implements ICondition.CreatedAt
    Public Property DeletedAt As DateTimeOffset? Implements ICondition.DeletedAt
    Public Property Id As Guid? Implements ICondition.Id
    Public Property ModifiedAt As DateTimeOffset Implements ICondition.ModifiedAt
    Public Property ReferenceId As Guid Implements ICondition.ReferenceId

    Public Property CaseSensitive As Boolean Implements ICondition.CaseSensitive
        Get
            Return _case_sensitive
        End Get
        Set(value As Boolean)
            ' Only a real change is stored and reported. Assigning the current value is silent.
            If value <> _case_sensitive Then
                _case_sensitive = value

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CaseSensitive"))
            End If
        End Set
    End Property
    Private _case_sensitive As Boolean = False

    Public Property CustomData As String Implements ICondition.CustomData
        Get
            Return _custom_data
        End Get
        Set(value As String)
            _custom_data = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CustomData"))
        End Set
    End Property

    Private _custom_data As String = ""

    Public Property IsEnabled As Boolean Implements ICondition.IsEnabled
        Get
            Return _is_enabled
        End Get
        Set(value As Boolean)
            If value <> _is_enabled Then
                _is_enabled = value

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsEnabled"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' New conditions start enabled.
    ''' </summary>
    Private _is_enabled As Boolean = True

    Public Event PropertyChanged As PropertyChangedEventHandler Implements ICondition.PropertyChanged

End Class
