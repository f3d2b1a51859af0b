' AppService prepares workflow app designer models for editing and for storage, and keeps their
' input field names unique. Loading (LoadAppFromJson, SetAppFields, LoadHandleFormControl) moves
' each content-type control's stored default from Values into Content; for the Grouped design it
' also folds all pages into one. Saving (ToJson, SaveHandleFormControl) writes Content back into
' Values and replaces repeated Ids; for Grouped it splits the single page back into pages.
' CloneIxtaTo chains both directions through JSON. The name helpers walk pages, contents and
' controls, and some of them also walk Repeat children. Only the instance methods use the lazily
' created JsonService.
Imports System.Runtime.CompilerServices
Imports Telvolia.SeltaVia.App.Core.Model
Imports System.Text
Imports DalnoFen.Types
Imports DalnoFen.Interfaces.BriteNex

Public Class AppService
    ''' <summary>
    ''' The serializer is built on the first use of JsonService, and that one instance is reused by
    ''' every later call on this AppService.
    ''' </summary>
    Private _json_service As New Lazy(Of JsonService)
    Public ReadOnly Property JsonService() As JsonService
        Get
            Return _json_service.Value
        End Get
    End Property

    ''' <summary>
    ''' Encodes bytes as Base64. Any exception from the conversion, such as the one for Nothing
    ''' input, yields String.Empty instead of propagating.
    ''' </summary>
    Public Shared Function ByteToString(data() As Byte) As String
        Try
            Return Convert.ToBase64String(data)
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Decodes Base64 text. Input that is Nothing or not valid Base64 makes the conversion throw;
    ''' that is swallowed and Nothing is returned, so callers must check for Nothing before using
    ''' the array.
    ''' </summary>
    Public Shared Function StringToByte(data As String) As Byte()
        Try
            Return Convert.FromBase64String(data)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The clone is made by a JSON round trip: first ToJson, which also alters the source app, then
    ''' deserialization as ICApp, then the load-side normalization of SetAppFields. Only the app
    ''' gets a new Id; pages, contents and controls keep the Ids written by ToJson. The CType throws
    ''' InvalidCastException if the deserialized object is not a WorkflowAppDesigner.
    ''' </summary>
    Public Function CloneIxtaTo(app As WorkflowAppDesigner) As WorkflowAppDesigner
        Dim app_json = ToJson(app)

        Dim clone As WorkflowAppDesigner = CType(JsonService.Deserialize(Of ICApp)(app_json), WorkflowAppDesigner)
        SetAppFields(clone)
        clone.Id = Guid.NewGuid()
        clone.HasUnsavedChanges = False
        Return clone
    End Function

    ''' <summary>
    ''' A blank name is never unique. GetFieldNames also collects the element's own name when the
    ''' element already sits on a page, so this returns False for such an element. The check only
    ''' tells a new name apart from the existing ones.
    ''' </summary>
    Public Shared Function IsUniqueFieldName(ByVal app As WorkflowAppDesigner, ByVal element As FormControlDesigner) As Boolean
        If String.IsNullOrWhiteSpace(element.InputFieldName) Then
            Return False
        End If

        Dim names = GetFieldNames(app)
        Return Not names.Contains(element.InputFieldName)
    End Function

    ''' <summary>
    ''' The parameter is typed Object, so the Pages, Content and FormControls accesses are resolved
    ''' at run time. Names go into a case-sensitive set, so "City" and "city" count as different.
    ''' Children of controls other than Repeat are not collected, and neither is anything below a
    ''' Repeat's direct children.
    ''' </summary>
    Private Shared Function GetFieldNames(app As Object) As HashSet(Of String)
        Dim names As New HashSet(Of String)
        For Each p In app.Pages
            For Each c In p.Content
                For Each fc In c.FormControls
                    If Not String.IsNullOrWhiteSpace(fc.InputFieldName) Then
                        names.Add(fc.InputFieldName)
                    End If

                    ' Repeat children are added without the blank check, so a blank or Nothing
                    ' child name can enter the set; a blank top-level name never does.
                    If fc.Type = FormControlType.Repeat Then
                        For Each r_fc In fc.FormControls
                            names.Add(r_fc.InputFieldName)
                        Next
                    End If
                Next
            Next
        Next

        Return names
    End Function

    ''' <summary>
    ''' Besides the names already in the app, the names of up to two extra controls and of their
    ''' direct children count as taken, which covers controls that are not yet on a page. Blank
    ''' names are not added. The element is changed in place through its InputFieldName property.
    ''' </summary>
    Public Shared Sub SetUniqueInputFieldName(ByVal app As WorkflowAppDesigner, ByRef element As FormControlDesigner, ByVal Optional additional_control As DalnoFen.Interfaces.BriteNex.IFormControl = Nothing,
                                              Optional ByVal additional_control2 As DalnoFen.Interfaces.BriteNex.IFormControl = Nothing)
        Dim names = GetFieldNames(app)
        If additional_control2 IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(additional_control2.InputFieldName) AndAlso Not names.Contains(additional_control2.InputFieldName) Then
                names.Add(additional_control2.InputFieldName)
            End If

            For Each fc In additional_control2.FormControls
                If Not String.IsNullOrWhiteSpace(fc.InputFieldName) AndAlso Not names.Contains(fc.InputFieldName) Then
                    names.Add(fc.InputFieldName)
                End If
            Next
        End If

        If additional_control IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(additional_control.InputFieldName) AndAlso Not names.Contains(additional_control.InputFieldName) Then
                names.Add(additional_control.InputFieldName)
            End If

            For Each fc In additional_control.FormControls
                If Not String.IsNullOrWhiteSpace(fc.InputFieldName) AndAlso Not names.Contains(fc.InputFieldName) Then
                    names.Add(fc.InputFieldName)
                End If
            Next
        End If


        ' When no name exists yet, the base key is the cleaned HeaderTitle. Otherwise it is the
        ' current name with any trailing underscore-and-digits suffix removed, so renumbering
        ' starts over from the stem. Example: taken names are {"city", "city_1", "city_7"} and the
        ' element is named "city_7". The key becomes "city", "city_1" is taken, and "city_2" is
        ' chosen.
        Dim cnt = 1
        Dim key = element.ClearText(element.HeaderTitle)
        If String.IsNullOrWhiteSpace(element.InputFieldName) Then
            element.InputFieldName = key
        Else
            key = element.InputFieldName
            key = System.Text.RegularExpressions.Regex.Replace(key, "_\d+$", "")
        End If

        ' The loop runs only while the current name is taken, so a free name is kept as it is. The
        ' suffix counter starts at 1 on each call.
        While names.Contains(element.InputFieldName)
            element.InputFieldName = key & "_" & cnt.ToString()
            cnt += 1
        End While
    End Sub

    ''' <summary>
    ''' Every top-level control is checked except Repeat controls: their own names are skipped and
    ''' each of their direct children is checked instead. Controls are visited page by page, and the
    ''' first repeated name ends validation with an ApplicationException. Blank names are filled in
    ''' along the way, so the app may already be partly changed when the exception is thrown.
    ''' </summary>
    Public Shared Sub ValidateApp(app As WorkflowAppDesigner)
        Dim names As New HashSet(Of String)
        SyncLock names
            For Each p In app.Pages
                For Each c In p.Content
                    For Each fc In c.FormControls
                        If fc.Type = FormControlType.Repeat Then
                            For Each r_fc In fc.FormControls
                                HandleNames(app, r_fc, names)
                            Next
                        Else
                            HandleNames(app, fc, names)
                        End If
                    Next
                Next
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' A blank name is generated from the cleaned HeaderTitle, adding "_1", "_2" and so on until
    ''' IsUniqueInputFieldName finds no other top-level control with that name. The name, generated
    ''' or given, is then checked against the names seen earlier in this pass.
    ''' IsUniqueInputFieldName ignores Repeat children, so a generated name that matches a Repeat
    ''' child seen earlier still throws here.
    ''' </summary>
    Private Shared Sub HandleNames(app As WorkflowAppDesigner, element As FormControlDesigner, names As HashSet(Of String))
        If String.IsNullOrWhiteSpace(element.InputFieldName) Then
            Dim cnt = 1
            Dim key = element.ClearText(element.HeaderTitle)
            element.InputFieldName = key
            While Not IsUniqueInputFieldName(element, app)
                element.InputFieldName = key & "_" & cnt.ToString()
                cnt += 1
            End While

            If names.Contains(element.InputFieldName) Then
                Throw New ApplicationException("Der Name eines Bausteins ist mehrfach vorhanden!" & vbNewLine & "Name: " & element.InputFieldName)
            Else
                names.Add(element.InputFieldName)
            End If
        Else
            If names.Contains(element.InputFieldName) Then
                Throw New ApplicationException("Der Name eines Bausteins ist mehrfach vorhanden!" & vbNewLine & "Name: " & element.InputFieldName)
            Else
                names.Add(element.InputFieldName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A Nothing app counts as error-free. The search stops at the first top-level control or
    ''' direct Repeat child whose MissingOptionsWarning is not blank. Each visited control is cast
    ''' to FormControlDesigner, which throws InvalidCastException for any other IFormControl
    ''' implementation.
    ''' </summary>
    Public Shared Function AppHasErrors(app As WorkflowAppDesigner) As Boolean
        If app Is Nothing Then
            Return False
        Else
            For Each page In app.Pages
                For Each content In page.Content
                    For Each element In content.FormControls
                        If Not String.IsNullOrWhiteSpace(CType(element, FormControlDesigner).MissingOptionsWarning) Then
                            Return True
                        End If

                        If element.Type = FormControlType.Repeat Then
                            For Each r_element In element.FormControls
                                If Not String.IsNullOrWhiteSpace(CType(r_element, FormControlDesigner).MissingOptionsWarning) Then
                                    Return True
                                End If
                            Next
                        End If
                    Next
                Next
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Only top-level controls are compared. The element is skipped by Id, so its own name does not
    ''' count against it. VB string equality treats Nothing and "" as equal, so two blank names
    ''' match.
    ''' </summary>
    Private Shared Function IsUniqueInputFieldName(element As FormControlDesigner, app As WorkflowAppDesigner) As Boolean
        For Each page In app.Pages
            For Each c In page.Content
                For Each fc In c.FormControls
                    If fc.Id <> element.Id Then
                        If fc.InputFieldName = element.InputFieldName Then
                            Return False
                        End If
                    End If
                Next
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Nothing changes unless SchemaColorId holds a non-empty Guid. A matching scheme supplies the
    ''' three schema colors and the three font colors. With no match, those six are left as they
    ''' were, and only the validation and error colors come from a new ColorSchemeBlue.
    ''' </summary>
    Public Sub SetAppColor(ByRef app As WorkflowAppDesigner, colors As List(Of ColorScheme))
        'Farbschema
        If app.SchemaColorId.HasValue AndAlso app.SchemaColorId.Value <> Guid.Empty Then
            Dim color_id = app.SchemaColorId
            Dim color = colors.Where(Function(c) c.Id = color_id).FirstOrDefault()
            If color IsNot Nothing Then
                app.Layout.SchemaColor1 = color.SchemaColor1
                app.Layout.SchemaColor2 = color.SchemaColor2
                app.Layout.SchemaColor3 = color.SchemaColor3
                app.Layout.SchemaFontColor1 = color.SchemaFontColor1
                app.Layout.SchemaFontColor2 = color.SchemaFontColor2
                app.Layout.SchemaFontColor3 = color.SchemaFontColor3
            Else
                color = New ColorSchemeBlue
            End If

            app.Layout.ValidationColorSuccess = color.ValidationColorSuccess
            app.Layout.ValidationColorFail = color.ValidationColorFail
            app.Layout.ErrorColor = color.ErrorColor
        End If
        'Ende: Farbschema
    End Sub

    ''' <summary>
    ''' In each design, a content Id already seen in this app gets a fresh Guid, so contents stay
    ''' distinguishable, including after Grouped merges pages. c.Id.Value throws when a content has
    ''' no Id. Designs other than the three listed are left unchanged apart from the flag. The
    ''' closing cast requires the ICApp to be a WorkflowAppDesigner.
    ''' </summary>
    Public Sub SetAppFields(ByRef app As ICApp)

        'Layout
        Dim l_ids As New List(Of Guid)

        Select Case app.Layout.PredefinedDesign
            Case Design.Grouped
                ' Grouped keeps a single page in the designer. The first content of every later
                ' page is appended to the first page and that page is removed; any further
                ' contents of those pages are not carried over. Looping over a list copy lets
                ' pages be removed during the loop.
                Dim pages = app.Pages.ToList
                For pIndex = 1 To pages.Count - 1
                    Dim np = pages(pIndex)
                    app.Pages.First().Content.Add(np.Content.First())
                    app.Pages.Remove(np)
                Next

                For Each p In app.Pages
                    For Each c In p.Content
                        ' Example: content Ids A, B, A across the pages keep A and B, and the
                        ' third content gets a new Guid, which is then recorded as well.
                        If Not l_ids.Contains(c.Id.Value) Then
                            l_ids.Add(c.Id.Value)
                        Else
                            c.Id = Guid.NewGuid()
                            l_ids.Add(c.Id.Value)
                        End If

                        For Each fi In c.FormControls
                            LoadHandleFormControl(fi)
                        Next
                    Next
                Next
            Case Design.Profi
                For Each p In app.Pages
                    For Each c In p.Content
                        If Not l_ids.Contains(c.Id.Value) Then
                            l_ids.Add(c.Id.Value)
                        Else
                            c.Id = Guid.NewGuid()
                            l_ids.Add(c.Id.Value)
                        End If
                    Next

                    Try
                        ' Profi treats each page as one element: only the first control of the
                        ' first content is handled. A page title that differs from the control's
                        ' Header is copied into its Title. A page without content makes the line
                        ' after the Catch throw.
                        If (Not String.IsNullOrWhiteSpace(p.Title) AndAlso p.Title <> CType(p.Content.FirstOrDefault().FormControls.FirstOrDefault(), FormControlDesigner).Header) Then
                            p.Content.FirstOrDefault().FormControls.FirstOrDefault().Title = p.Title
                        End If
                    Catch ex As Exception
                    End Try

                    ' Other controls on a Profi page keep their Values as stored. When the first
                    ' content has no controls, el is Nothing and LoadHandleFormControl returns
                    ' without change.
                    Dim el As FormControlDesigner = CType(p.Content.FirstOrDefault().FormControls.FirstOrDefault(), FormControlDesigner)
                    LoadHandleFormControl(el)
                Next
            Case Design.Standard
                For Each p In app.Pages
                    For Each c In p.Content
                        If Not l_ids.Contains(c.Id.Value) Then
                            l_ids.Add(c.Id.Value)
                        Else
                            c.Id = Guid.NewGuid()
                            l_ids.Add(c.Id.Value)
                        End If

                        For Each fi In c.FormControls
                            LoadHandleFormControl(fi)
                        Next
                    Next
                Next
        End Select

        ' Loading ends with the app marked as unchanged, whatever the conversions above did to the
        ' flag.
        CType(app, WorkflowAppDesigner).HasUnsavedChanges = False
    End Sub

    ''' <summary>
    ''' This is the reverse of SaveHandleFormControl: it moves the first stored value into Content
    ''' for content-type controls. DateTime values are parsed with the current culture and
    ''' reformatted by Mode: Time as "HH:mm:ss", Date as "yyyy-MM-dd", and anything else in the
    ''' sortable "s" pattern. Repeat children are handled by recursion, so Repeats nested in Repeats
    ''' are reached too; children of other control types are not.
    ''' </summary>
    Private Sub LoadHandleFormControl(el As FormControlDesigner)
        If el IsNot Nothing Then
            If IsElementWithContent(el) AndAlso el.Values.Any() Then
                If el.Type = FormControlType.DateTime Then
                    Dim dt As DateTime
                    ' If the stored text does not parse, Content keeps its previous value, but
                    ' Values is still cleared below, so the stored default is lost.
                    If DateTime.TryParse(el.Values.First().Content, dt) Then
                        Select Case el.Mode
                            Case TimeMode.Time
                                el.Content = dt.ToString("HH:mm:ss")
                            Case TimeMode.Date
                                el.Content = dt.ToString("yyyy-MM-dd")
                            Case Else
                                el.Content = dt.ToString("s")
                        End Select
                    End If
                Else
                    el.Content = el.Values.First().Content
                End If

                ' Clearing Values leaves Content as the only copy of the value while editing.
                ' SaveHandleFormControl or HandleFormControlToJson later rebuilds Values from it.
                el.Values.Clear()
            End If

            If el.Type = FormControlType.Repeat Then
                For Each r_fi In el.FormControls
                    LoadHandleFormControl(r_fi)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' The JSON is deserialized straight to WorkflowAppDesigner and then gets the same load
    ''' normalization as in CloneIxtaTo, so a Grouped app comes back as one page.
    ''' </summary>
    Public Function LoadAppFromJson(app_json As String) As WorkflowAppDesigner
        Dim app = JsonService.Deserialize(Of WorkflowAppDesigner)(app_json)
        SetAppFields(app)
        Return app
    End Function

    ''' <summary>
    ''' The five listed types are the ones whose value lives in Content while editing and in Values
    ''' when stored. A Nothing element yields False.
    ''' </summary>
    Public Shared Function IsElementWithContent(ByVal element As FormControlDesigner) As Boolean
        If element Is Nothing Then
            Return False
        Else
            Return element.Type = FormControlType.Formula OrElse element.Type = FormControlType.DateTime OrElse
                element.Type = FormControlType.Slider OrElse element.Type = FormControlType.Textbox OrElse
                element.Type = FormControlType.StarRating
        End If
    End Function

    ''' <summary>
    ''' This is the same conversion as the inner part of LoadHandleFormControl, but without its
    ''' checks. The caller must pass a control with at least one value, because First throws
    ''' InvalidOperationException on empty Values. The type is not checked, and children are not
    ''' visited.
    ''' </summary>
    Public Shared Sub HandleElementWithContent(ByRef element As FormControlDesigner)
        If element.Type = FormControlType.DateTime Then
            Dim dt As DateTime
            If DateTime.TryParse(element.Values.First().Content, dt) Then
                Select Case element.Mode
                    Case TimeMode.Time
                        element.Content = dt.ToString("HH:mm:ss")
                    Case TimeMode.Date
                        element.Content = dt.ToString("yyyy-MM-dd")
                    Case Else
                        element.Content = dt.ToString("s")
                End Select
            End If
        Else
            element.Content = element.Values.First().Content
        End If

        element.Values.Clear()
    End Sub

    ''' <summary>
    ''' Serializing and deserializing yields a separate object graph, so the copy can be rewritten
    ''' without touching el. Ids survive the round trip, and the Id lookups in FormControlToJson
    ''' rely on that.
    ''' </summary>
    Private Function GetFormControlCopy(el As FormControlDesigner) As FormControlDesigner
        Dim json = JsonService.Serialize(el)
        Return JsonService.Deserialize(Of FormControlDesigner)(json)
    End Function

    ''' <summary>
    ''' Serializes a single control in its stored form without changing it, unlike
    ''' SaveHandleFormControl, which rewrites in place. The copy's Values are rebuilt from
    ''' el.Content, then those of Repeat children, and for a Group those of its children and of the
    ''' children of any Repeat it holds.
    ''' </summary>
    Public Function FormControlToJson(el As FormControlDesigner) As String
        Dim copy = GetFormControlCopy(el)
        HandleFormControlToJson(el, copy)

        If el.Type = FormControlType.Repeat Then
            For Each r_fi As FormControlDesigner In el.FormControls
                CopyChildValues(r_fi, copy.FormControls)
            Next
        End If

        If el.Type = FormControlType.Group Then
            For Each g_fi As FormControlDesigner In el.FormControls
                CopyChildValues(g_fi, copy.FormControls)
                If g_fi.Type = FormControlType.Repeat Then
                    ' The Repeat's counterpart inside the Group's copy is found by Id, and its
                    ' children are updated there. A Repeat missing from the copy is skipped.
                    Dim gc = (From c In copy.FormControls Where c.Id = g_fi.Id).FirstOrDefault()
                    If gc IsNot Nothing Then
                        For Each r_fi As FormControlDesigner In g_fi.FormControls
                            CopyChildValues(r_fi, gc.FormControls)
                        Next
                    End If
                End If
            Next
        End If

        Return JsonService.Serialize(copy)
    End Function

    ''' <summary>
    ''' The child's values, rewritten from its Content, are copied into the matching child of the
    ''' copy, found by Id. Unmatched children are skipped.
    ''' </summary>
    Private Sub CopyChildValues(child As FormControlDesigner, copy_children As IList(Of IFormControl))
        Dim child_copy = GetFormControlCopy(child)
        HandleFormControlToJson(child, child_copy)
        If IsElementWithContent(child_copy) Then
            Dim fic = (From c In copy_children Where c.Id = child.Id).FirstOrDefault()
            If fic IsNot Nothing Then
                fic.Values.Clear()
                For Each v In child_copy.Values
                    fic.Values.Add(v)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Example: a Textbox with Content "42" gives the copy one default value "42"; with empty
    ''' Content the copy's Values are cleared. DateTime Content is reparsed with Date.Parse, which
    ''' throws FormatException on unparseable text, and written in the "s" pattern. Controls of
    ''' other types leave the copy untouched.
    ''' </summary>
    Private Sub HandleFormControlToJson(el As FormControlDesigner, copy As FormControlDesigner)
        If IsElementWithContent(el) AndAlso Not String.IsNullOrEmpty(el.Content) Then
            copy.Values.Clear()

            If el.Type = FormControlType.DateTime Then
                copy.Values.Add(New ValueJson() With {.IsDefault = True, .Content = Date.Parse(el.Content).ToString("s")})
            Else
                copy.Values.Add(New ValueJson() With {.IsDefault = True, .Content = el.Content})
            End If
        ElseIf IsElementWithContent(el) Then
            copy.Values.Clear()
        End If
    End Sub

    ''' <summary>
    ''' One list spans pages, contents, controls and the controls' direct children. An Id repeated
    ''' anywhere in that walk, even between a page and a content, is replaced at its second and
    ''' later sightings, while the first keeps it. Missing Ids count as equal, so only the first
    ''' Nothing Id is kept.
    ''' </summary>
    Private Sub FixDuplicateId(ByRef app_copy As WorkflowAppDesigner)
        Dim ids As New List(Of Guid?)
        For Each p In app_copy.Pages
            If ids.Contains(p.Id) Then
                p.Id = Guid.NewGuid()
            Else
                ids.Add(p.Id)
            End If

            For Each c In p.Content
                If ids.Contains(c.Id) Then
                    c.Id = Guid.NewGuid()
                Else
                    ids.Add(c.Id)
                End If

                For Each fi In c.FormControls
                    If ids.Contains(fi.Id) Then
                        fi.Id = Guid.NewGuid()
                    Else
                        ids.Add(fi.Id)
                    End If

                    For Each r_fi In fi.FormControls
                        If ids.Contains(r_fi.Id) Then
                            r_fi.Id = Guid.NewGuid()
                        Else
                            ids.Add(r_fi.Id)
                        End If
                    Next
                Next
            Next
        Next
    End Sub

    Public Function ToJson(app As WorkflowAppDesigner) As String
        ' The flag is read before the version defaults are filled in and written back afterwards,
        ' so filling them does not leave it changed.
        Dim hasChanges = app.HasUnsavedChanges
        If String.IsNullOrWhiteSpace(app.XmlVersion) Then
            app.XmlVersion = "2.0"
        End If
        If String.IsNullOrWhiteSpace(app.AppVersion) Then
            app.AppVersion = "1.0"
        End If
        app.HasUnsavedChanges = hasChanges

        ' app_copy is the same object as app, so the ID fixes and the Values rewriting below also
        ' change the caller's app. Only the Grouped branch switches to a separately deserialized
        ' copy, before splitting pages.
        Dim app_copy = app
        ' This second reading of the flag is the value that the Grouped branch stores before
        ' serializing and that the check after the Select restores.
        Dim hasUnsavedChanges = app_copy.HasUnsavedChanges
        FixDuplicateId(app_copy)

        ' Only the controls chosen here are save-converted. SaveHandleFormControl itself covers
        ' Repeat children, but children of Group controls are not reached.
        Select Case app_copy.Layout.PredefinedDesign
            Case Design.Grouped
                For Each p In app_copy.Pages
                    For Each c In p.Content
                        For Each el In c.FormControls
                            SaveHandleFormControl(el)
                        Next
                    Next
                Next

                ' The flag is restored before serializing, so the copy carries the value captured
                ' at the start.
                app_copy.HasUnsavedChanges = hasUnsavedChanges
                Dim json = JsonService.Serialize(CType(app_copy, ICApp))
                app_copy = CType(JsonService.Deserialize(Of ICApp)(json), WorkflowAppDesigner)

                ' This is the inverse of the merge in SetAppFields. Every content after the first
                ' on the first page becomes its own page, taking its Id and Title from that
                ' content. The list is a snapshot because Content changes inside the loop. The
                ' first page must hold at least one content, or contents(0) throws.
                Dim contents = app_copy.Pages.First().Content.ToList()
                ' Example: a first page with contents C0, C1 and C2 becomes three pages. The first
                ' keeps C0 and takes its title, and two new pages hold C1 and C2 with their Ids
                ' and titles.
                For contentIndex = 1 To contents.Count - 1
                    Dim cont = contents(contentIndex)
                    Dim np As New PageDesigner()
                    np.Title = cont.Title
                    np.Id = cont.Id
                    np.Content.Add(cont)
                    app_copy.Pages.First().Content.Remove(cont)
                    app_copy.Pages.Add(np)
                Next

                app_copy.Pages.First().Title = contents(0).Title

                For Each p In app_copy.Pages
                    For Each c In p.Content
                        For Each el In c.FormControls
                            ' Each control goes through Load and then Save again. Load moves the
                            ' Values written earlier back into Content and clears them, and Save
                            ' rebuilds Values from that Content, so each content-type value passes
                            ' through the DateTime formatting once more.
                            LoadHandleFormControl(el)
                            SaveHandleFormControl(el)
                        Next
                    Next
                Next
                ' Grouped returns here, so the flag check after the Select is not applied to this
                ' copy.
                Return JsonService.Serialize(CType(app_copy, ICApp))
            Case Design.Profi
                For Each p In app_copy.Pages
                    Try
                        ' This is the save-side counterpart of the Profi load: the page title is
                        ' taken from the page's first control's HeaderTitle.
                        p.Title = CType(p.Content.FirstOrDefault().FormControls.FirstOrDefault(), FormControlDesigner).HeaderTitle
                    Catch ex As Exception
                    End Try

                    ' A page with no content makes this line throw NullReferenceException, since
                    ' the Try above covers only the title. When the first content has no controls,
                    ' el is Nothing and nothing is converted.
                    Dim el As FormControlDesigner = CType(p.Content.FirstOrDefault().FormControls.FirstOrDefault(), FormControlDesigner)
                    SaveHandleFormControl(el)
                Next
            Case Design.Standard
                For Each p In app_copy.Pages
                    For Each c In p.Content
                        For Each el In c.FormControls
                            SaveHandleFormControl(el)
                        Next
                    Next
                Next
        End Select

        ' The flag can only be lowered here. If it was False before the conversion and is True
        ' now, it is reset to False; if it was True, it stays True.
        If Not hasUnsavedChanges Then
            If app_copy.HasUnsavedChanges Then
                app_copy.HasUnsavedChanges = hasUnsavedChanges
            End If
        End If

        Return JsonService.Serialize(CType(app_copy, ICApp))
    End Function

    ''' <summary>
    ''' Prepares one control for storage, in place. An empty visibility condition set is replaced by
    ''' Nothing. For content-type controls, non-empty Content becomes the single default value and
    ''' empty Content clears Values. DateTime Content is reparsed with Date.Parse, which throws
    ''' FormatException on bad text, and written as "s". Direct Repeat children get the same value
    ''' rewrite, but not the condition cleanup.
    ''' </summary>
    Private Sub SaveHandleFormControl(el As FormControlDesigner)
        If el IsNot Nothing Then
            If el.ReportItemVisibilityCondition IsNot Nothing AndAlso Not el.ReportItemVisibilityCondition.Conditions.Any() Then
                el.ReportItemVisibilityCondition = Nothing
            End If
            If el.ReportVisibilityCondition IsNot Nothing AndAlso Not el.ReportVisibilityCondition.Conditions.Any() Then
                el.ReportVisibilityCondition = Nothing
            End If
            If IsElementWithContent(el) AndAlso Not String.IsNullOrEmpty(el.Content) Then
                el.Values.Clear()
                If el.Type = FormControlType.DateTime Then
                    el.Values.Add(New ValueJson() With {.IsDefault = True, .Content = Date.Parse(el.Content).ToString("s")})
                Else
                    el.Values.Add(New ValueJson() With {.IsDefault = True, .Content = el.Content})
                End If
            ElseIf IsElementWithContent(el) Then
                el.Values.Clear()
            End If

            If el.Type = FormControlType.Repeat Then
                ' The loop variable's type casts each child to FormControlDesigner, which throws
                ' InvalidCastException for another IFormControl implementation. Children of these
                ' children are not visited.
                For Each r_fi As FormControlDesigner In el.FormControls
                    If IsElementWithContent(r_fi) AndAlso Not String.IsNullOrEmpty(r_fi.Content) Then
                        r_fi.Values.Clear()
                        If r_fi.Type = FormControlType.DateTime Then
                            r_fi.Values.Add(New ValueJson() With {.IsDefault = True, .Content = Date.Parse(r_fi.Content).ToString("s")})
                        Else
                            r_fi.Values.Add(New ValueJson() With {.IsDefault = True, .Content = r_fi.Content})
                        End If

                    ElseIf IsElementWithContent(r_fi) Then
                        r_fi.Values.Clear()
                    End If
                Next
            End If

        End If
    End Sub

End Class
