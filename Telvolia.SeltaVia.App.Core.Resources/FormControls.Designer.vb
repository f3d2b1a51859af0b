Option Strict On
Option Explicit On


'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"), _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Public Class FormControls

    Private Shared resourceMan As Global.System.Resources.ResourceManager

    Private Shared resourceCulture As Global.System.Globalization.CultureInfo

    Friend Sub New()
    End Sub

    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Telvolia.SeltaVia.App.Core.Resources.FormControls", GetType(FormControls).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property

    '''<summary>
    '''  Overrides the current thread's CurrentUICulture property for all
    '''  resource lookups using this strongly typed resource class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Public Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set(ByVal value As Global.System.Globalization.CultureInfo)
            resourceCulture = value
        End Set
    End Property

    Public Shared ReadOnly Property Barcode_Description() As String
        Get
            Return ResourceManager.GetString("Barcode_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Barcode_Header() As String
        Get
            Return ResourceManager.GetString("Barcode_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Camera_Description() As String
        Get
            Return ResourceManager.GetString("Camera_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Camera_Header() As String
        Get
            Return ResourceManager.GetString("Camera_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Checkbox_Description() As String
        Get
            Return ResourceManager.GetString("Checkbox_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Checkbox_Header() As String
        Get
            Return ResourceManager.GetString("Checkbox_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DateTime_Description() As String
        Get
            Return ResourceManager.GetString("DateTime_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DateTime_Header() As String
        Get
            Return ResourceManager.GetString("DateTime_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Drawing_Description() As String
        Get
            Return ResourceManager.GetString("Drawing_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Drawing_Header() As String
        Get
            Return ResourceManager.GetString("Drawing_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Gps_Description() As String
        Get
            Return ResourceManager.GetString("Gps_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Gps_Header() As String
        Get
            Return ResourceManager.GetString("Gps_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GroupedList_Description() As String
        Get
            Return ResourceManager.GetString("GroupedList_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GroupedList_Header() As String
        Get
            Return ResourceManager.GetString("GroupedList_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Image_Description() As String
        Get
            Return ResourceManager.GetString("Image_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Image_Header() As String
        Get
            Return ResourceManager.GetString("Image_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Label_Description() As String
        Get
            Return ResourceManager.GetString("Label_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Label_Header() As String
        Get
            Return ResourceManager.GetString("Label_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Option_Description() As String
        Get
            Return ResourceManager.GetString("Option_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Option_Header() As String
        Get
            Return ResourceManager.GetString("Option_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Radio_Description() As String
        Get
            Return ResourceManager.GetString("Radio_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Radio_Header() As String
        Get
            Return ResourceManager.GetString("Radio_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RatingScale_Description() As String
        Get
            Return ResourceManager.GetString("RatingScale_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RatingScale_Header() As String
        Get
            Return ResourceManager.GetString("RatingScale_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Repeat_Description() As String
        Get
            Return ResourceManager.GetString("Repeat_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Repeat_Header() As String
        Get
            Return ResourceManager.GetString("Repeat_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Signature_Description() As String
        Get
            Return ResourceManager.GetString("Signature_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Signature_Header() As String
        Get
            Return ResourceManager.GetString("Signature_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StarRating_Description() As String
        Get
            Return ResourceManager.GetString("StarRating_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StarRating_Header() As String
        Get
            Return ResourceManager.GetString("StarRating_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TextBoxEmail_Description() As String
        Get
            Return ResourceManager.GetString("TextBoxEmail_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TextBoxEmail_Header() As String
        Get
            Return ResourceManager.GetString("TextBoxEmail_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TextBoxMulti_Description() As String
        Get
            Return ResourceManager.GetString("TextBoxMulti_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TextBoxMulti_Header() As String
        Get
            Return ResourceManager.GetString("TextBoxMulti_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TextBoxNumeric_Description() As String
        Get
            Return ResourceManager.GetString("TextBoxNumeric_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TextBoxNumeric_Header() As String
        Get
            Return ResourceManager.GetString("TextBoxNumeric_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TextBoxPhone_Description() As String
        Get
            Return ResourceManager.GetString("TextBoxPhone_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TextBoxPhone_Header() As String
        Get
            Return ResourceManager.GetString("TextBoxPhone_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TextBoxSingle_Description() As String
        Get
            Return ResourceManager.GetString("TextBoxSingle_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TextBoxSingle_Header() As String
        Get
            Return ResourceManager.GetString("TextBoxSingle_Header", resourceCulture)
        End Get
    End Property
End Class
