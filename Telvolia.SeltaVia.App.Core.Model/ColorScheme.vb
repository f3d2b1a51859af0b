' Holds one set of UI colors plus a title, an id and timestamps, and reports changes through
' PropertyChanged. The colors are error, navigation font, three scheme colors with matching font
' colors, and validation pass and fail. The constructor gives every color a default, so a bare
' instance is usable; the built-in schemes derive from it and overwrite the scheme and font colors
' after it runs. Each color setter stores into its own private field and then raises
' PropertyChanged with the property's name.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Xml.Serialization
Imports DalnoFen.Interfaces.Designer
Imports Newtonsoft.Json

''' <summary>
''' The XmlInclude lets XmlSerializer write and read a ColorSchemeCustom where a ColorScheme is
''' expected, marking it with an xsi:type attribute; both classes declare this same root name and
''' namespace.
''' </summary>
<XmlRootAttribute("ColorScheme", [Namespace]:="https://vendor.example/MetaApp")>
<XmlType([Namespace]:="https://vendor.example/MetaApp")>
<XmlInclude(GetType(ColorSchemeCustom))>
Public Class ColorScheme
    Implements IColorSchema

    ''' <summary>
    ''' Runs before any subscriber can attach, so the events raised by these setters reach no
    ''' handler. Six-digit HTML codes give opaque colors; for example #F74222 becomes red 247, green
    ''' 66, blue 34.
    ''' </summary>
    Public Sub New()
        ErrorColor = ColorTranslator.FromHtml("#F74222")
        NavigationFontColor = ColorTranslator.FromHtml("#ffffff")
        SchemaColor1 = ColorTranslator.FromHtml("#ffffff")
        SchemaColor2 = ColorTranslator.FromHtml("#ffffff")
        SchemaColor3 = ColorTranslator.FromHtml("#ffffff")
        SchemaFontColor1 = ColorTranslator.FromHtml("#ffffff")
        SchemaFontColor2 = ColorTranslator.FromHtml("#ffffff")
        SchemaFontColor3 = ColorTranslator.FromHtml("#000000")
        StandardColorVariation = 0.8
        ' The field already starts as "", so the Title setter sees no change here and raises
        ' nothing.
        Title = ""
        ValidationColorFail = ColorTranslator.FromHtml("#F01E28")
        ValidationColorSuccess = ColorTranslator.FromHtml("#1EB450")
        IsCustomScheme = False
    End Sub

    Public Property ErrorColor As Color Implements IColorSchema.ErrorColor
        Get
            Return _err_color
        End Get
        Set(value As Color)
            _err_color = value
            ' Raised on every assignment, even when the new color equals the old one; the other
            ' color setters behave the same way.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ErrorColor)))
        End Set
    End Property

    Public Property Id As Guid? Implements IColorSchema.Id
    Public Property NavigationFontColor As Color Implements IColorSchema.NavigationFontColor
        Get
            Return _nav_font_color
        End Get
        Set(value As Color)
            _nav_font_color = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(NavigationFontColor)))
        End Set
    End Property

    Public Property SchemaColor1 As Color Implements IColorSchema.SchemaColor1
        Get
            Return _schema_color_1
        End Get
        Set(value As Color)
            _schema_color_1 = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SchemaColor1)))
        End Set
    End Property

    Public Property SchemaColor2 As Color Implements IColorSchema.SchemaColor2
        Get
            Return _schema_color_2
        End Get
        Set(value As Color)
            _schema_color_2 = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SchemaColor2)))
        End Set
    End Property

    Public Property SchemaColor3 As Color Implements IColorSchema.SchemaColor3
        Get
            Return _schema_color_3
        End Get
        Set(value As Color)
            _schema_color_3 = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SchemaColor3)))
        End Set
    End Property

    Public Property SchemaFontColor1 As Color Implements IColorSchema.SchemaFontColor1
        Get
            Return _schema_font_color_1
        End Get
        Set(value As Color)
            _schema_font_color_1 = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SchemaFontColor1)))
        End Set
    End Property

    Public Property SchemaFontColor2 As Color Implements IColorSchema.SchemaFontColor2
        Get
            Return _schema_font_color_2
        End Get
        Set(value As Color)
            _schema_font_color_2 = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SchemaFontColor2)))
        End Set
    End Property

    Public Property SchemaFontColor3 As Color Implements IColorSchema.SchemaFontColor3
        Get
            Return _schema_font_color_3
        End Get
        Set(value As Color)
            _schema_font_color_3 = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SchemaFontColor3)))
        End Set
    End Property

    ''' <summary>
    ''' Like Id and the timestamps below, this is an auto-property: assigning it raises no
    ''' PropertyChanged, so bound views get no notice of the new value.
    ''' </summary>
    Public Property StandardColorVariation As Double Implements IColorSchema.StandardColorVariation

    Public Property Title As String Implements IColorSchema.Title
        Get
            Return _title
        End Get
        Set(value As String)
            ' Only Title checks for a change before storing. VB string comparison treats Nothing
            ' and "" as equal, so assigning Nothing while the title is "" keeps "" and raises no
            ' event.
            If _title <> value Then
                _title = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Title)))
            End If
        End Set
    End Property

    Public Property ValidationColorFail As Color Implements IColorSchema.ValidationColorFail
        Get
            Return _val_color_fail
        End Get
        Set(value As Color)
            _val_color_fail = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ValidationColorFail)))
        End Set
    End Property

    Public Property ValidationColorSuccess As Color Implements IColorSchema.ValidationColorSuccess
        Get
            Return _val_color_success
        End Get
        Set(value As Color)
            _val_color_success = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ValidationColorSuccess)))
        End Set
    End Property

    ''' <summary>
    ''' The class names only IColorSchema in its Implements clause, so this clause compiles only
    ''' because IColorSchema itself extends INotifyPropertyChanged.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private _err_color As Color
    Private _nav_font_color As Color
    Private _schema_color_1 As Color
    Private _schema_color_2 As Color
    Private _schema_color_3 As Color
    Private _schema_font_color_1 As Color
    Private _schema_font_color_2 As Color
    Private _schema_font_color_3 As Color
    Private _title As String = ""
    Private _val_color_fail As Color
    Private _val_color_success As Color

    ''' <summary>
    ''' Both serializers skip this flag, so after loading it comes only from the constructor of the
    ''' created type: False for ColorScheme, True for ColorSchemeCustom.
    ''' </summary>
    <XmlIgnore>
    <JsonIgnore>
    Public Property IsCustomScheme As Boolean

    Public Property CreatedAt As DateTimeOffset Implements IColorSchema.CreatedAt
    Public Property DeletedAt As DateTimeOffset? Implements IColorSchema.DeletedAt
    Public Property ModifiedAt As DateTimeOffset Implements IColorSchema.ModifiedAt
    Public Property ReferenceId As Guid Implements IColorSchema.ReferenceId
End Class
