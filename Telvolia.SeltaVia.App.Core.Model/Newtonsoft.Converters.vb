' Json.NET converters here let members typed as DalnoFen interfaces deserialize into concrete
' model and designer classes. Most of them subclass CustomCreationConverter, whose Create ignores
' objectType and returns one fixed new instance that the base class then fills from the JSON.
' JsonCreationConverter is a variant whose Create first sees the loaded JObject, so
' DalnoFenFormControlConverter can choose a control class from the "type" field and rewrite bad
' enum fields before the object is filled. DesignerJson.CreateSettings puts these converters into
' one settings object, and they only act when a serializer uses those settings.
Imports DalnoFen.Interfaces.Portal
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports DalnoFen.Interfaces.Designer
Imports DalnoFen.Interfaces.BriteNex
Imports DalnoFen.Interfaces.Pris
Imports DalnoFen.Models.Pris
Imports DalnoFen.Models.BriteNex
Imports DalnoFen.Models
Imports DalnoFen.Types

''' <summary>
''' CustomCreationConverter matches the interface and any type assignable to it. Its CanWrite is
''' False, so it only shapes reading, and writing uses Json.NET's normal serialization of the
''' concrete object.
''' </summary>
Public Class DalnoFenReportConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of IReport)
    ''' <summary>
    ''' objectType is not consulted, so every IReport-compatible member read with these settings
    ''' becomes a new Report.
    ''' </summary>
    Public Overrides Function Create(objectType As Type) As IReport
        Return New Report()

    End Function
End Class

Public Class DalnoFenDataListConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of DalnoFen.Interfaces.Designer.IDataList)
    ''' <summary>
    ''' The interface is fully qualified to pick the Designer IDataList, and the instance comes from
    ''' the unqualified DataList.
    ''' </summary>
    Public Overrides Function Create(objectType As Type) As DalnoFen.Interfaces.Designer.IDataList
        Return New DataList()

    End Function
End Class

Public Class DalnoFenColorSchemeConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of DalnoFen.Interfaces.Designer.IColorSchema)
    Public Overrides Function Create(objectType As Type) As DalnoFen.Interfaces.Designer.IColorSchema
        Return New ColorScheme()

    End Function
End Class

Public Class DalnoFenUserConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of IDomainUser)
    Public Overrides Function Create(objectType As Type) As IDomainUser
        Return New User()

    End Function
End Class

Public Class DalnoFenAddressConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of IAddress)
    Public Overrides Function Create(objectType As Type) As IAddress
        Return New Address()

    End Function
End Class

''' <summary>
''' The Pris converters name their concrete classes by full namespace, each creating the matching
''' DalnoFen.Models.Pris type.
''' </summary>
Public Class DalnoFenDoneItemConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of DalnoFen.Interfaces.Pris.IDoneItem)
    Public Overrides Function Create(objectType As Type) As DalnoFen.Interfaces.Pris.IDoneItem
        Return New DalnoFen.Models.Pris.DoneItem()

    End Function
End Class

Public Class DalnoFenDatabaseConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of DalnoFen.Interfaces.Pris.IDatabase)
    Public Overrides Function Create(objectType As Type) As DalnoFen.Interfaces.Pris.IDatabase
        Return New DalnoFen.Models.Pris.Database()

    End Function
End Class

Public Class DalnoFenTaskPropertyConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of DalnoFen.Interfaces.Pris.ITaskProperty)
    Public Overrides Function Create(objectType As Type) As DalnoFen.Interfaces.Pris.ITaskProperty
        Return New DalnoFen.Models.Pris.TaskProperty()

    End Function
End Class

Public Class DalnoFenTaskMappingConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of DalnoFen.Interfaces.Pris.ITaskMapping)
    Public Overrides Function Create(objectType As Type) As DalnoFen.Interfaces.Pris.ITaskMapping
        Return New DalnoFen.Models.Pris.TaskMapping()

    End Function
End Class


Public Class DalnoFenUserMappingConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of DalnoFen.Interfaces.Pris.IUserMapping)
    Public Overrides Function Create(objectType As Type) As DalnoFen.Interfaces.Pris.IUserMapping
        Return New DalnoFen.Models.Pris.UserMapping()

    End Function
End Class

Public Class DalnoFenTableConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of DalnoFen.Interfaces.Pris.ITable)
    Public Overrides Function Create(objectType As Type) As DalnoFen.Interfaces.Pris.ITable
        Return New DalnoFen.Models.Pris.Table()

    End Function
End Class

Public Class DalnoFenStateMappingConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of DalnoFen.Interfaces.Pris.IStateMapping)
    Public Overrides Function Create(objectType As Type) As DalnoFen.Interfaces.Pris.IStateMapping
        Return New DalnoFen.Models.Pris.StateMapping()

    End Function
End Class

Public Class DalnoFenRelationConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of DalnoFen.Interfaces.Pris.IRelation)
    Public Overrides Function Create(objectType As Type) As DalnoFen.Interfaces.Pris.IRelation
        Return New DalnoFen.Models.Pris.Relation()

    End Function
End Class

Public Class DalnoFenMapItemConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of DalnoFen.Interfaces.Pris.IMapItem)
    Public Overrides Function Create(objectType As Type) As DalnoFen.Interfaces.Pris.IMapItem
        Return New DalnoFen.Models.Pris.MapItem()

    End Function
End Class

Public Class DalnoFenMappingConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of DalnoFen.Interfaces.Pris.IMapping)
    Public Overrides Function Create(objectType As Type) As DalnoFen.Interfaces.Pris.IMapping
        Return New DalnoFen.Models.Pris.Mapping()

    End Function
End Class

Public Class DalnoFenWorkflowAppConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of DalnoFen.Interfaces.BriteNex.ICApp)
    ''' <summary>
    ''' Every ICApp is read as a WorkflowAppDesigner, and every IPage below is read as a
    ''' PageDesigner.
    ''' </summary>
    Public Overrides Function Create(objectType As Type) As DalnoFen.Interfaces.BriteNex.ICApp
        Return New WorkflowAppDesigner()

    End Function
End Class

Public Class DalnoFenPageConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of IPage)
    Public Overrides Function Create(objectType As Type) As IPage
        Return New PageDesigner()
    End Function
End Class

Public Class DalnoFenDataBindingConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of IDataBinding)
    Public Overrides Function Create(objectType As Type) As IDataBinding
        Return New DataBindingJson()
    End Function
End Class

Public Class DalnoFenTextStyleConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of ITextStyle)
    Public Overrides Function Create(objectType As Type) As ITextStyle
        Return New TextStyle()
    End Function
End Class

''' <summary>
''' The base for converters that must look at an object's JSON before picking the class to create;
''' subclasses supply only Create.
''' </summary>
Public MustInherit Class JsonCreationConverter(Of T)
    Inherits JsonConverter


    ''' <summary>
    ''' This is true for T itself and for any class or interface assignable to T, so members
    ''' declared as a concrete control class also pass through ReadJson.
    ''' </summary>
    Public Overrides Function CanConvert(objectType As Type) As Boolean
        Return GetType(T).IsAssignableFrom(objectType)
    End Function

    Public Overrides ReadOnly Property CanWrite() As Boolean
        Get
            ' With CanWrite False, Json.NET does not call WriteJson during serialization, and
            ' values are written with their default contract.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Order matters: Create runs before Populate and may edit jsonObject, and the reader for
    ''' Populate is made from that edited object, so any defaults written by Create are what gets
    ''' loaded. A JSON null yields Nothing. Any other token must be a JSON object, because an array
    ''' value makes JObject.Load throw.
    ''' </summary>
    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object

        If reader.TokenType = JsonToken.Null Then Return Nothing

        ' Load JObject from stream
        Dim jsonObject As JObject = Linq.JObject.Load(reader)

        ' Create target object based on JObject
        Dim target As T = Create(objectType, jsonObject)
        ' Populate the object properties
        serializer.Populate(jsonObject.CreateReader(), target)

        ' existingValue is never used, so an object already held by the parent member is replaced
        ' by the newly created target rather than filled in place.
        Return target

    End Function

    Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)

        ' JToken.FromObject builds the token with its own default serializer, not the passed-in
        ' serializer and its converters.
        Dim token As JToken = JToken.FromObject(value)

        If token.Type = JTokenType.Object Then

            token.WriteTo(writer)
        Else
            token.WriteTo(writer)

        End If

    End Sub


    ''' <summary>
    ''' The result must be a non-Nothing instance of T, because ReadJson passes it straight to
    ''' Populate. Edits made to jObject here are what Populate reads.
    ''' </summary>
    Public MustOverride Function Create(objectType As Type, jObject As JObject) As T
End Class

Public Class DalnoFenFormControlConverter
    Inherits JsonCreationConverter(Of IFormControl)
    ''' <summary>
    ''' The control class is chosen by the JSON "type" name, and the JSON is repaired first so
    ''' Populate sees consistent values.
    ''' </summary>
    Public Overrides Function Create(ByVal objectType As Type, jObject As JObject) As IFormControl
        ' Indexing a JObject by a missing key gives Nothing, while a JSON null gives a null
        ' JValue, so only a truly absent "type" skips to the fallback at the end.
        Dim typeToken As JToken = jObject("type")
        If typeToken IsNot Nothing Then
            Dim controlType As FormControlType
            ' Enum.TryParse here is case-sensitive. A null or unrecognised name is rewritten to
            ' Textbox both in the JSON and in controlType, so the control loads as a text box with a
            ' matching type field. A numeric string parses even when no member has that value, and
            ' then falls to Case Else.
            If System.Enum.TryParse(CType(typeToken, String), controlType) = False Then jObject("type") = FormControlType.Textbox.ToString() : controlType = FormControlType.Textbox
            ' textMode is checked for every control that has a type field, not only text boxes.
            Dim textModeToken As JToken = jObject("textMode")
            Dim textMode As TextboxMode
            ' When textMode is absent or not a TextboxMode name, the JSON gets "IsSingleLine", and
            ' Populate reads that value like any other field. For example, {"type":"Slider"} gains
            ' "textMode":"IsSingleLine".
            If System.Enum.TryParse(CType(textModeToken, String), textMode) = False Then jObject("textMode") = "IsSingleLine"

            ' Traced example: {"type":"Gps"} parses to FormControlType.Gps and yields a
            ' GpsFormControl. {"type":"gps"} fails the case-sensitive parse, is rewritten to
            ' Textbox and yields a TextBoxFormControl. An enum member added later needs its own
            ' Case here, or it is read as a plain FormControlDesigner.
            Select Case controlType
                Case FormControlType.Slider
                    ' Each branch returns an empty instance, and every field, including the
                    ' possibly rewritten type and textMode, is set afterwards by Populate.
                    Return New SliderFormControl()
                Case FormControlType.File
                    Return New FileFormControl
                Case FormControlType.Audio
                    Return New AudioFormControl
                Case FormControlType.Location
                    Return New LocationFormControl()
                Case FormControlType.DataSet
                    Return New DataSetFormControl
                Case FormControlType.BarCode
                    Return New BarcodeFormControl
                Case FormControlType.Camera
                    Return New CameraFormControl
                Case FormControlType.DateTime
                    Return New DateTimeFormControl
                Case FormControlType.Textbox
                    Return New TextBoxFormControl
                Case FormControlType.Group
                    Return New GroupFormControl
                Case FormControlType.Repeat
                    Return New RepeatFormControl
                Case FormControlType.Text
                    Return New TextFormControl
                Case FormControlType.CheckBox
                    Return New CheckboxFormControl()
                Case FormControlType.Gps
                    Return New GpsFormControl()
                Case FormControlType.Signature
                    Return New SignatureFormControl()
                Case FormControlType.Options
                    Return New OptionsFormControl
                Case FormControlType.RadioButton
                    Return New RadioButtonFormControl
                Case FormControlType.Image
                    Return New ImageFormControl
                Case FormControlType.Drawing

                    Return New DrawingFormControl
                Case FormControlType.RatingScale
                    Return New RatingScaleFormControl()
                Case FormControlType.StarRating
                    Return New StarRatingFormControl()
                Case FormControlType.Document
                    Return New DocumentFormControl()
                Case FormControlType.Separator
                    Return New SeparatorFormControl
                Case FormControlType.Formula
                    Return New FormulaFormControl()
                Case FormControlType.BarcodeGenerator
                    Return New BarcodeGeneratorFormControl
                ' This is reached by FormControlType names that have no Case above and by numeric
                ' strings that parse to values with no member.
                Case Else
                    Return New FormControlDesigner
            End Select
        End If
        ' With no "type" key at all, the JSON is left unedited and the control becomes the base
        ' FormControlDesigner.
        Return New FormControlDesigner()
    End Function
End Class

Public Class DalnoFenVisibilityConditionConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of IVisibilityCondition)
    ''' <summary>
    ''' Like the other simple converters, this always gives a fresh VisibilityCondition, and the
    ''' following converters map ICondition, IValue, IResource and ILayout to one concrete class
    ''' each.
    ''' </summary>
    Public Overrides Function Create(objectType As Type) As IVisibilityCondition
        Return New VisibilityCondition()

    End Function
End Class

Public Class DalnoFenConditionConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of ICondition)
    Public Overrides Function Create(objectType As Type) As ICondition
        Return New Condition()

    End Function
End Class

Public Class DalnoFenValueConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of IValue)
    Public Overrides Function Create(objectType As Type) As IValue
        Return New ValueJson()
    End Function
End Class

Public Class DalnoFenResourceConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of IResource)
    Public Overrides Function Create(objectType As Type) As IResource
        Return New ResourceJson()
    End Function
End Class

Public Class DalnoFenLayoutConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of ILayout)
    Public Overrides Function Create(objectType As Type) As ILayout
        Return New Layout()
    End Function
End Class

''' <summary>
''' The settings of the designer's JSON with every converter above and DalnoFen's value converters;
''' JsonService and FormControlDesigner.Clone use them.
''' </summary>
Public Module DesignerJson
    ''' <summary>
    ''' A new settings object and new converter instances are built on every call, so a caller can
    ''' change its copy without affecting other callers.
    ''' </summary>
    Public Function CreateSettings() As JsonSerializerSettings
        ' ReferenceLoopHandling.Ignore skips a member whose value is an object already being
        ' written further up the same path, instead of failing on the loop.
        ' NullValueHandling.Ignore leaves out null members on write and skips null values on read,
        ' so constructor defaults survive. For example, Contract's Features stays an empty list
        ' when the JSON has "Features":null.
        Dim settings As New JsonSerializerSettings With {.ReferenceLoopHandling = ReferenceLoopHandling.Ignore, .NullValueHandling = NullValueHandling.Ignore}
        ' Json.NET uses the first converter in this list whose CanConvert is true, so if one class
        ' implemented two of these interfaces, the earlier entry would decide how it is read. The
        ' last four entries handle individual value types rather than creating model classes.
        For Each converter As JsonConverter In {
            New DalnoFenWorkflowAppConverter, New DalnoFenPageConverter, New DalnoFenDataBindingConverter, New DalnoFenFormControlConverter,
            New DalnoFenValueConverter, New DalnoFenResourceConverter, New DalnoFenLayoutConverter, New DalnoFenTextStyleConverter,
            New DalnoFenVisibilityConditionConverter, New DalnoFenConditionConverter, New DalnoFenContractConverter, New DalnoFenReportConverter,
            New DalnoFenDataListConverter, New DalnoFenColorSchemeConverter, New DalnoFenMappingConverter, New DalnoFenMapItemConverter,
            New DalnoFenRelationConverter, New DalnoFenStateMappingConverter, New DalnoFenTableConverter, New DalnoFenUserMappingConverter,
            New DalnoFenTaskMappingConverter, New DalnoFenTaskPropertyConverter, New DalnoFenDoneItemConverter, New DalnoFenDatabaseConverter,
            New DalnoFenUserConverter, New DalnoFenAddressConverter, New DalnoFen.JsonConverter.ColorJsonConverter,
            New DalnoFen.JsonConverter.DateTimeJsonConverter, New DalnoFen.JsonConverter.StringGuidConverter, New DalnoFen.JsonConverter.DecimalConverter}
            ' Converters only apply once they are in settings.Converters, so a new interface
            ' converter must also be added to the list above to take effect.
            settings.Converters.Add(converter)
        Next
        Return settings
    End Function
End Module
