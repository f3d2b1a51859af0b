Imports DalnoFen.Interfaces.BriteNex
Imports Newtonsoft.Json
Imports Telvolia.SeltaVia.App.Core.Model

''' <summary>
''' Checks that the JSON converters pick the concrete designer control class from each "type" name,
''' including controls nested under formControls. It also checks that an app saved with the full
''' converter set reads back with its pages, nested controls and visibility conditions, and that an
''' unknown type name falls back to a text box. Read deserializes through the IFormControl
''' interface, so the converters alone decide which class is created.
''' </summary>
Public Class FormControlConverterTests

    Private Shared Function Read(json As String) As IFormControl
        ' Only the form control and value converters are passed, so Read covers JSON at the
        ' control level without the app, page, layout or condition converters.
        Return JsonConvert.DeserializeObject(Of IFormControl)(json, New DalnoFenFormControlConverter(), New DalnoFenValueConverter())
    End Function

    <Fact>
    Public Sub TypeNameBuildsItsPresetAlsoForChildControls()
        Dim group = Read("{""type"":""Group"",""formControls"":[{""type"":""Camera"",""inputFieldName"":""Foto""}]}")

        Assert.IsType(Of GroupFormControl)(group)
        Dim child = Assert.IsType(Of CameraFormControl)(group.FormControls.Single())
        Assert.Equal("Foto", child.InputFieldName)
    End Sub

    <Fact>
    Public Sub SavedAppLoadsBackWithItsPagesPresetsAndConditions()
        Dim settings As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore}
        For Each c As JsonConverter In {New DalnoFenWorkflowAppConverter, New DalnoFenPageConverter, New DalnoFenFormControlConverter, New DalnoFenValueConverter,
                                        New DalnoFenLayoutConverter, New DalnoFenVisibilityConditionConverter, New DalnoFenConditionConverter}
            settings.Converters.Add(c)
        Next
        Dim app As New WorkflowAppDesigner With {.Name = "App"}
        app.Pages.Add(New PageDesigner With {.Title = "Seite"})
        app.Pages(0).Content.Add(New GroupFormControl)
        Dim field As New TextBoxFormControl With {.InputFieldName = "Grund", .VisibilityCondition = New VisibilityCondition}
        field.VisibilityCondition.Conditions.Add(New Condition With {.Source = "Zustimmung"})
        app.Pages(0).Content(0).FormControls.Add(field)

        ' The round trip reads back as ICApp rather than WorkflowAppDesigner, so the app and page
        ' converters must produce PageDesigner and the condition converters must restore a
        ' Condition with its Source.
        Dim back = JsonConvert.DeserializeObject(Of ICApp)(JsonConvert.SerializeObject(app, settings), settings)

        Dim loaded = Assert.IsType(Of TextBoxFormControl)(Assert.IsType(Of PageDesigner)(back.Pages.Single()).Content.Single().FormControls.Single())
        Assert.Equal("Zustimmung", loaded.VisibilityCondition.Conditions.Single().Source)
    End Sub

    <Fact>
    Public Sub UnknownTypeNameLoadsAsTextBox()
        ' The type name matches no known control, and the expected result is a TextBoxFormControl
        ' whose Type is also Textbox.
        Dim control = Read("{""type"":""Gibtsnicht""}")

        Assert.IsType(Of TextBoxFormControl)(control)
        Assert.Equal(DalnoFen.Types.FormControlType.Textbox, control.Type)
    End Sub
End Class
