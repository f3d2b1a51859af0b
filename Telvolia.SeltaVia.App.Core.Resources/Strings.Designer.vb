''' <summary>
'''  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
''' </summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
Public Class Strings

    Private Shared resourceMan As Global.System.Resources.ResourceManager

    Private Shared resourceCulture As Global.System.Globalization.CultureInfo

    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
    Friend Sub New()
        MyBase.New()
    End Sub

    '''<summary>
    '''  Gibt die zwischengespeicherte ResourceManager-Instanz zurück, die von dieser Klasse verwendet wird.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Telvolia.SeltaVia.App.Core.Resources.Strings", GetType(Strings).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property

    '''<summary>
    '''  Überschreibt die CurrentUICulture-Eigenschaft des aktuellen Threads für alle
    '''  Ressourcenzuordnungen, die diese stark typisierte Ressourcenklasse verwenden.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Public Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set(value As Global.System.Globalization.CultureInfo)
            resourceCulture = value
        End Set
    End Property

    Public Shared ReadOnly Property _Default() As String
        Get
            Return ResourceManager.GetString("_Default", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property _New() As String
        Get
            Return ResourceManager.GetString("_New", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property _New_ToolTip() As String
        Get
            Return ResourceManager.GetString("_New_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property _Select() As String
        Get
            Return ResourceManager.GetString("_Select", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AfterText() As String
        Get
            Return ResourceManager.GetString("AfterText", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AllowSendWithError() As String
        Get
            Return ResourceManager.GetString("AllowSendWithError", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AllRightsReserved() As String
        Get
            Return ResourceManager.GetString("AllRightsReserved", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property App() As String
        Get
            Return ResourceManager.GetString("App", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppDesigner_Title() As String
        Get
            Return ResourceManager.GetString("AppDesigner_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppFormControls() As String
        Get
            Return ResourceManager.GetString("AppFormControls", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppIcon() As String
        Get
            Return ResourceManager.GetString("AppIcon", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppIcon_Description() As String
        Get
            Return ResourceManager.GetString("AppIcon_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppIcon_Select() As String
        Get
            Return ResourceManager.GetString("AppIcon_Select", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppList() As String
        Get
            Return ResourceManager.GetString("AppList", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppList_Refresh() As String
        Get
            Return ResourceManager.GetString("AppList_Refresh", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppLogo() As String
        Get
            Return ResourceManager.GetString("AppLogo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppLogo_Description() As String
        Get
            Return ResourceManager.GetString("AppLogo_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppLogo_Select() As String
        Get
            Return ResourceManager.GetString("AppLogo_Select", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppMode() As String
        Get
            Return ResourceManager.GetString("AppMode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppName() As String
        Get
            Return ResourceManager.GetString("AppName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppNameExists() As String
        Get
            Return ResourceManager.GetString("AppNameExists", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings() As String
        Get
            Return ResourceManager.GetString("AppSettings", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Close_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_Close_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Close_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_Close_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_App_BgColor1_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_App_BgColor1_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_App_BgColor1_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_App_BgColor1_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_App_BgColor2_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_App_BgColor2_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_App_BgColor2_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_App_BgColor2_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_App_BgColor3_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_App_BgColor3_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_App_BgColor3_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_App_BgColor3_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_App_Colors_Available() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_App_Colors_Available", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_App_Colors_Default() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_App_Colors_Default", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_App_Colors_Extended() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_App_Colors_Extended", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_App_FontColor1_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_App_FontColor1_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_App_FontColor1_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_App_FontColor1_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_App_FontColor2_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_App_FontColor2_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_App_FontColor2_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_App_FontColor2_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_App_FontColor3_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_App_FontColor3_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_App_FontColor3_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_App_FontColor3_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_App_Header() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_App_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_Header() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_Icon_Delete_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_Icon_Delete_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_Icon_Delete_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_Icon_Delete_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_Icon_Load_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_Icon_Load_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_Icon_Load_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_Icon_Load_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_Icon_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_Icon_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_Logo_Delete_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_Logo_Delete_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_Logo_Delete_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_Logo_Delete_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_Logo_Load_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_Logo_Load_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_Logo_Load_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_Logo_Load_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_Logo_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_Logo_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_Schema_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_Schema_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Graphics_Schema_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_Graphics_Schema_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_IdentValue_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_IdentValue_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_IdentValue_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_IdentValue_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Name_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_Name_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Name_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_Name_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Results_AllowInvalidData_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_Results_AllowInvalidData_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Results_AllowInvalidData_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_Results_AllowInvalidData_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Results_CanSaveOnLeavingApp_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_Results_CanSaveOnLeavingApp_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Results_CanSaveOnLeavingApp_ToolTip_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_Results_CanSaveOnLeavingApp_ToolTip_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Results_GroupHeader() As String
        Get
            Return ResourceManager.GetString("AppSettings_Results_GroupHeader", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Results_SendDefaultReport_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_Results_SendDefaultReport_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Results_SendDefaultReport_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_Results_SendDefaultReport_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Results_SendDefaultReport_ToolTip_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_Results_SendDefaultReport_ToolTip_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Results_TargetPage_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_Results_TargetPage_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Results_TargetPage_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_Results_TargetPage_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Settings_Header() As String
        Get
            Return ResourceManager.GetString("AppSettings_Settings_Header", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Tasks_AllowDispatch_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_Tasks_AllowDispatch_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Tasks_AllowDispatch_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_Tasks_AllowDispatch_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Tasks_GroupHeader() As String
        Get
            Return ResourceManager.GetString("AppSettings_Tasks_GroupHeader", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Tasks_TaskOnly_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_Tasks_TaskOnly_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_Tasks_TaskOnly_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_Tasks_TaskOnly_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_TimeStamp_Disable_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_TimeStamp_Disable_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_TimeStamp_Disable_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_TimeStamp_Disable_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_TimeStamp_Enable_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_TimeStamp_Enable_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_TimeStamp_Enable_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_TimeStamp_Enable_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_TimeStamp_GroupHeader() As String
        Get
            Return ResourceManager.GetString("AppSettings_TimeStamp_GroupHeader", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_TimeStamp_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_TimeStamp_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_TimeStamp_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_TimeStamp_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_UseButtonNavigationOnLargeScreen_Description() As String
        Get
            Return ResourceManager.GetString("AppSettings_UseButtonNavigationOnLargeScreen_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_UseButtonNavigationOnLargeScreen_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_UseButtonNavigationOnLargeScreen_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_ValidUntil_Title() As String
        Get
            Return ResourceManager.GetString("AppSettings_ValidUntil_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings_ValidUntil_ToolTip() As String
        Get
            Return ResourceManager.GetString("AppSettings_ValidUntil_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppType() As String
        Get
            Return ResourceManager.GetString("AppType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppWorkSpace() As String
        Get
            Return ResourceManager.GetString("AppWorkSpace", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppWorkSpace_Description() As String
        Get
            Return ResourceManager.GetString("AppWorkSpace_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppWorkSpaceEmptyApp_Description() As String
        Get
            Return ResourceManager.GetString("AppWorkSpaceEmptyApp_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppWorkspaceEmptyAppStd_Description() As String
        Get
            Return ResourceManager.GetString("AppWorkspaceEmptyAppStd_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AppWorkspacveEmptyGroup_Description() As String
        Get
            Return ResourceManager.GetString("AppWorkspacveEmptyGroup_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property BackGroundColor1() As String
        Get
            Return ResourceManager.GetString("BackGroundColor1", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property BackgroundColor2() As String
        Get
            Return ResourceManager.GetString("BackgroundColor2", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property BackgroundColor3() As String
        Get
            Return ResourceManager.GetString("BackgroundColor3", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property BasicSettings() As String
        Get
            Return ResourceManager.GetString("BasicSettings", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property BeforeText() As String
        Get
            Return ResourceManager.GetString("BeforeText", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Busy_CheckUpdate As String
        Get
            Return ResourceManager.GetString("Busy_CheckUpdate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Busy_DataListsCreate As String
        Get
            Return ResourceManager.GetString("Busy_DataListsCreate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Busy_DataListsDelete As String
        Get
            Return ResourceManager.GetString("Busy_DataListsDelete", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Busy_DataListsUpdate As String
        Get
            Return ResourceManager.GetString("Busy_DataListsUpdate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Busy_LoadingColorScheme As String
        Get
            Return ResourceManager.GetString("Busy_LoadingColorScheme", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Busy_LoadingContract As String
        Get
            Return ResourceManager.GetString("Busy_LoadingContract", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Busy_LoadingCurrentApp As String
        Get
            Return ResourceManager.GetString("Busy_LoadingCurrentApp", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Busy_LoadingCurrentMapping As String
        Get
            Return ResourceManager.GetString("Busy_LoadingCurrentMapping", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Busy_LoadingDataLists As String
        Get
            Return ResourceManager.GetString("Busy_LoadingDataLists", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Busy_LoadingDesigner As String
        Get
            Return ResourceManager.GetString("Busy_LoadingDesigner", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Busy_Login As String
        Get
            Return ResourceManager.GetString("Busy_Login", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Busy_SaveApp As String
        Get
            Return ResourceManager.GetString("Busy_SaveApp", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Busy_SaveMapping As String
        Get
            Return ResourceManager.GetString("Busy_SaveMapping", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Busy_UndoApp As String
        Get
            Return ResourceManager.GetString("Busy_UndoApp", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Busy_UserCreate As String
        Get
            Return ResourceManager.GetString("Busy_UserCreate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Busy_UserUpdate As String
        Get
            Return ResourceManager.GetString("Busy_UserUpdate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Busy_Waiting As String
        Get
            Return ResourceManager.GetString("Busy_Waiting", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Button_AllOnOff() As String
        Get
            Return ResourceManager.GetString("Button_AllOnOff", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Cancel() As String
        Get
            Return ResourceManager.GetString("Cancel", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CloseWindow() As String
        Get
            Return ResourceManager.GetString("CloseWindow", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ColorScheme() As String
        Get
            Return ResourceManager.GetString("ColorScheme", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ComingNext() As String
        Get
            Return ResourceManager.GetString("ComingNext", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Contract_Apps() As String
        Get
            Return ResourceManager.GetString("Contract_Apps", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Contract_DataLists() As String
        Get
            Return ResourceManager.GetString("Contract_DataLists", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Contract_Package() As String
        Get
            Return ResourceManager.GetString("Contract_Package", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Contract_PayMethod() As String
        Get
            Return ResourceManager.GetString("Contract_PayMethod", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Contract_Runtime() As String
        Get
            Return ResourceManager.GetString("Contract_Runtime", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Contract_Space() As String
        Get
            Return ResourceManager.GetString("Contract_Space", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Contract_Start() As String
        Get
            Return ResourceManager.GetString("Contract_Start", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Contract_Users() As String
        Get
            Return ResourceManager.GetString("Contract_Users", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CountMax() As String
        Get
            Return ResourceManager.GetString("CountMax", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CountMin() As String
        Get
            Return ResourceManager.GetString("CountMin", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CreateApp() As String
        Get
            Return ResourceManager.GetString("CreateApp", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Data() As String
        Get
            Return ResourceManager.GetString("Data", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DataLists() As String
        Get
            Return ResourceManager.GetString("DataLists", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DataLists_Caption() As String
        Get
            Return ResourceManager.GetString("DataLists_Caption", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DataLists_CaptionNew() As String
        Get
            Return ResourceManager.GetString("DataLists_CaptionNew", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DataLists_CaptionSave() As String
        Get
            Return ResourceManager.GetString("DataLists_CaptionSave", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DataLists_CaptionUpdate() As String
        Get
            Return ResourceManager.GetString("DataLists_CaptionUpdate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DataLists_CheckBoxText() As String
        Get
            Return ResourceManager.GetString("DataLists_CheckBoxText", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DataLists_FilterText() As String
        Get
            Return ResourceManager.GetString("DataLists_FilterText", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DataLists_Load() As String
        Get
            Return ResourceManager.GetString("DataLists_Load", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DataLists_LoadMapped() As String
        Get
            Return ResourceManager.GetString("DataLists_LoadMapped", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DataLists_Name() As String
        Get
            Return ResourceManager.GetString("DataLists_Name", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DataLists_New() As String
        Get
            Return ResourceManager.GetString("DataLists_New", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DataLists_QuestionLoad() As String
        Get
            Return ResourceManager.GetString("DataLists_QuestionLoad", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DataLists_QuestionSaveExist() As String
        Get
            Return ResourceManager.GetString("DataLists_QuestionSaveExist", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DataLists_RowDelete() As String
        Get
            Return ResourceManager.GetString("DataLists_RowDelete", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DataLists_RowEdit() As String
        Get
            Return ResourceManager.GetString("DataLists_RowEdit", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DataLists_SaveNew() As String
        Get
            Return ResourceManager.GetString("DataLists_SaveNew", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DataLists_Show() As String
        Get
            Return ResourceManager.GetString("DataLists_Show", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DataLists_ValueDelete() As String
        Get
            Return ResourceManager.GetString("DataLists_ValueDelete", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DataLists_Values() As String
        Get
            Return ResourceManager.GetString("DataLists_Values", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Delete() As String
        Get
            Return ResourceManager.GetString("Delete", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Delete_Caption() As String
        Get
            Return ResourceManager.GetString("Delete_Caption", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Delete_Complete() As String
        Get
            Return ResourceManager.GetString("Delete_Complete", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Delete_Description() As String
        Get
            Return ResourceManager.GetString("Delete_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Delete_FormControl_ToolTip() As String
        Get
            Return ResourceManager.GetString("Delete_FormControl_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Delete_Question() As String
        Get
            Return ResourceManager.GetString("Delete_Question", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Delete_Select() As String
        Get
            Return ResourceManager.GetString("Delete_Select", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Delete_Success() As String
        Get
            Return ResourceManager.GetString("Delete_Success", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Delete_ToolTip() As String
        Get
            Return ResourceManager.GetString("Delete_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Description() As String
        Get
            Return ResourceManager.GetString("Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Display() As String
        Get
            Return ResourceManager.GetString("Display", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Duplicate() As String
        Get
            Return ResourceManager.GetString("Duplicate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Duplicate_ToolTip() As String
        Get
            Return ResourceManager.GetString("Duplicate_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property EditColorScheme() As String
        Get
            Return ResourceManager.GetString("EditColorScheme", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Error_LoadLocalAppXml() As String
        Get
            Return ResourceManager.GetString("Error_LoadLocalAppXml", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Error_Login() As String
        Get
            Return ResourceManager.GetString("Error_Login", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Error_MoreInfo() As String
        Get
            Return ResourceManager.GetString("Error_MoreInfo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Error_SaveLocalAppXml() As String
        Get
            Return ResourceManager.GetString("Error_SaveLocalAppXml", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Error_Undo() As String
        Get
            Return ResourceManager.GetString("Error_Undo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Error_Update() As String
        Get
            Return ResourceManager.GetString("Error_Update", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FieldLengthMax() As String
        Get
            Return ResourceManager.GetString("FieldLengthMax", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FieldLengthMin() As String
        Get
            Return ResourceManager.GetString("FieldLengthMin", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FontColor1() As String
        Get
            Return ResourceManager.GetString("FontColor1", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FontColor2() As String
        Get
            Return ResourceManager.GetString("FontColor2", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FontColor3() As String
        Get
            Return ResourceManager.GetString("FontColor3", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FormControl() As String
        Get
            Return ResourceManager.GetString("FormControl", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GlobalDataLists() As String
        Get
            Return ResourceManager.GetString("GlobalDataLists", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GlobalDataLists_Caption() As String
        Get
            Return ResourceManager.GetString("GlobalDataLists_Caption", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GlobalDataLists_CaptionLogin() As String
        Get
            Return ResourceManager.GetString("GlobalDataLists_CaptionLogin", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GlobalDataLists_Long() As String
        Get
            Return ResourceManager.GetString("GlobalDataLists_Long", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GlobalDataLists_NameExist() As String
        Get
            Return ResourceManager.GetString("GlobalDataLists_NameExist", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GlobalDataLists_QuestionDelete() As String
        Get
            Return ResourceManager.GetString("GlobalDataLists_QuestionDelete", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GlobalDataLists_QuestionName() As String
        Get
            Return ResourceManager.GetString("GlobalDataLists_QuestionName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GlobalDataLists_ToolTip() As String
        Get
            Return ResourceManager.GetString("GlobalDataLists_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Hide() As String
        Get
            Return ResourceManager.GetString("Hide", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Horizontal() As String
        Get
            Return ResourceManager.GetString("Horizontal", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Input() As String
        Get
            Return ResourceManager.GetString("Input", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IsAutomaticPositionActive_Title() As String
        Get
            Return ResourceManager.GetString("IsAutomaticPositionActive_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property IsAutomaticPositionActive_ToolTip() As String
        Get
            Return ResourceManager.GetString("IsAutomaticPositionActive_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Konto() As String
        Get
            Return ResourceManager.GetString("Konto", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Load() As String
        Get
            Return ResourceManager.GetString("Load", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Load_Local_ToolTip() As String
        Get
            Return ResourceManager.GetString("Load_Local_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Local() As String
        Get
            Return ResourceManager.GetString("Local", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Login() As String
        Get
            Return ResourceManager.GetString("Login", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Login_Description() As String
        Get
            Return ResourceManager.GetString("Login_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Login_DescriptionLink() As String
        Get
            Return ResourceManager.GetString("Login_DescriptionLink", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Login_Domain() As String
        Get
            Return ResourceManager.GetString("Login_Domain", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Login_Domain_Watermark() As String
        Get
            Return ResourceManager.GetString("Login_Domain_Watermark", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Login_ForgotPassword() As String
        Get
            Return ResourceManager.GetString("Login_ForgotPassword", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Login_Password() As String
        Get
            Return ResourceManager.GetString("Login_Password", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Login_SaveData() As String
        Get
            Return ResourceManager.GetString("Login_SaveData", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Mapping() As String
        Get
            Return ResourceManager.GetString("Mapping", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MappingNameExists() As String
        Get
            Return ResourceManager.GetString("MappingNameExists", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MappingTypeResult() As String
        Get
            Return ResourceManager.GetString("MappingTypeResult", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MappingTypeTask() As String
        Get
            Return ResourceManager.GetString("MappingTypeTask", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Menu_Account() As String
        Get
            Return ResourceManager.GetString("Menu_Account", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Menu_Account_Description() As String
        Get
            Return ResourceManager.GetString("Menu_Account_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Menu_Close() As String
        Get
            Return ResourceManager.GetString("Menu_Close", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Menu_Close_Description() As String
        Get
            Return ResourceManager.GetString("Menu_Close_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Menu_Info() As String
        Get
            Return ResourceManager.GetString("Menu_Info", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Menu_Info_Description() As String
        Get
            Return ResourceManager.GetString("Menu_Info_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Menu_Login_Description() As String
        Get
            Return ResourceManager.GetString("Menu_Login_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Menu_User() As String
        Get
            Return ResourceManager.GetString("Menu_User", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Menu_User_Description() As String
        Get
            Return ResourceManager.GetString("Menu_User_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ModeGrpSelect() As String
        Get
            Return ResourceManager.GetString("ModeGrpSelect", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ModeProfi() As String
        Get
            Return ResourceManager.GetString("ModeProfi", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ModeProfiSelect() As String
        Get
            Return ResourceManager.GetString("ModeProfiSelect", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ModeStd() As String
        Get
            Return ResourceManager.GetString("ModeStd", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ModeStdSelect() As String
        Get
            Return ResourceManager.GetString("ModeStdSelect", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Name() As String
        Get
            Return ResourceManager.GetString("Name", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NewApp_Caption() As String
        Get
            Return ResourceManager.GetString("NewApp_Caption", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NewApp_Popup_Caption() As String
        Get
            Return ResourceManager.GetString("NewApp_Popup_Caption", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NewApp_ToolTip() As String
        Get
            Return ResourceManager.GetString("NewApp_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NewApp_ToolTip_Description() As String
        Get
            Return ResourceManager.GetString("NewApp_ToolTip_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NewGroup() As String
        Get
            Return ResourceManager.GetString("NewGroup", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NewValue() As String
        Get
            Return ResourceManager.GetString("NewValue", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property No() As String
        Get
            Return ResourceManager.GetString("No", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoGroupName() As String
        Get
            Return ResourceManager.GetString("NoGroupName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NotLoggedIn() As String
        Get
            Return ResourceManager.GetString("NotLoggedIn", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NumbersOnly() As String
        Get
            Return ResourceManager.GetString("NumbersOnly", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Ok() As String
        Get
            Return ResourceManager.GetString("Ok", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PageAfterSend() As String
        Get
            Return ResourceManager.GetString("PageAfterSend", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PageTitle() As String
        Get
            Return ResourceManager.GetString("PageTitle", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Portal() As String
        Get
            Return ResourceManager.GetString("Portal", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Position() As String
        Get
            Return ResourceManager.GetString("Position", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Preview() As String
        Get
            Return ResourceManager.GetString("Preview", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Publish() As String
        Get
            Return ResourceManager.GetString("Publish", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Publish_Caption() As String
        Get
            Return ResourceManager.GetString("Publish_Caption", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Publish_Description() As String
        Get
            Return ResourceManager.GetString("Publish_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Publish_Select() As String
        Get
            Return ResourceManager.GetString("Publish_Select", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Publish_Success() As String
        Get
            Return ResourceManager.GetString("Publish_Success", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Publish_ToolTip() As String
        Get
            Return ResourceManager.GetString("Publish_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Question_AppRace() As String
        Get
            Return ResourceManager.GetString("Question_AppRace", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Question_CustomColorExists() As String
        Get
            Return ResourceManager.GetString("Question_CustomColorExists", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Question_DeleteUser() As String
        Get
            Return ResourceManager.GetString("Question_DeleteUser", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Question_LoadLocalAppXmlNameExisting() As String
        Get
            Return ResourceManager.GetString("Question_LoadLocalAppXmlNameExisting", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Question_MappingRace() As String
        Get
            Return ResourceManager.GetString("Question_MappingRace", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Question_SaveAppInComplete() As String
        Get
            Return ResourceManager.GetString("Question_SaveAppInComplete", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Question_Undo() As String
        Get
            Return ResourceManager.GetString("Question_Undo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Question_UnSavedChanges_AppChange() As String
        Get
            Return ResourceManager.GetString("Question_UnSavedChanges_AppChange", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Question_UnsavedChanges_Close() As String
        Get
            Return ResourceManager.GetString("Question_UnsavedChanges_Close", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Question_UnsavedChanges_Login() As String
        Get
            Return ResourceManager.GetString("Question_UnsavedChanges_Login", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Question_UnsavedChanges_NewApp() As String
        Get
            Return ResourceManager.GetString("Question_UnsavedChanges_NewApp", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Recall_Success() As String
        Get
            Return ResourceManager.GetString("Recall_Success", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Required() As String
        Get
            Return ResourceManager.GetString("Required", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Runtime() As String
        Get
            Return ResourceManager.GetString("Runtime", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Save() As String
        Get
            Return ResourceManager.GetString("Save", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Save_Local_ToolTip() As String
        Get
            Return ResourceManager.GetString("Save_Local_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Save_ToolTip() As String
        Get
            Return ResourceManager.GetString("Save_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SaveColorScheme() As String
        Get
            Return ResourceManager.GetString("SaveColorScheme", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SendPageOnLastPage() As String
        Get
            Return ResourceManager.GetString("SendPageOnLastPage", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Settings() As String
        Get
            Return ResourceManager.GetString("Settings", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Settings_ToolTip() As String
        Get
            Return ResourceManager.GetString("Settings_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Show() As String
        Get
            Return ResourceManager.GetString("Show", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShowReportShowTextAndValueVisibility_Title() As String
        Get
            Return ResourceManager.GetString("ShowReportShowTextAndValueVisibility_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ShowReportShowTextAndValueVisibility_ToolTip() As String
        Get
            Return ResourceManager.GetString("ShowReportShowTextAndValueVisibility_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Success_SaveLocalAppXml() As String
        Get
            Return ResourceManager.GetString("Success_SaveLocalAppXml", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TaskDescription() As String
        Get
            Return ResourceManager.GetString("TaskDescription", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Tasks() As String
        Get
            Return ResourceManager.GetString("Tasks", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Template() As String
        Get
            Return ResourceManager.GetString("Template", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TimeStamp() As String
        Get
            Return ResourceManager.GetString("TimeStamp", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TimeStampOnFormControl() As String
        Get
            Return ResourceManager.GetString("TimeStampOnFormControl", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Undo() As String
        Get
            Return ResourceManager.GetString("Undo", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Undo_ToolTip() As String
        Get
            Return ResourceManager.GetString("Undo_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Update() As String
        Get
            Return ResourceManager.GetString("Update", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property UpdateAvailable_CurrentVersion() As String
        Get
            Return ResourceManager.GetString("UpdateAvailable_CurrentVersion", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property UpdateAvailable_Description() As String
        Get
            Return ResourceManager.GetString("UpdateAvailable_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property UpdateAvailable_NewVersion() As String
        Get
            Return ResourceManager.GetString("UpdateAvailable_NewVersion", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property UpdateAvailable_ReleaseDate() As String
        Get
            Return ResourceManager.GetString("UpdateAvailable_ReleaseDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Users_Caption() As String
        Get
            Return ResourceManager.GetString("Users_Caption", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Users_CreateFailure() As String
        Get
            Return ResourceManager.GetString("Users_CreateFailure", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Users_Delete() As String
        Get
            Return ResourceManager.GetString("Users_Delete", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Users_DeleteFailure() As String
        Get
            Return ResourceManager.GetString("Users_DeleteFailure", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Users_Edit() As String
        Get
            Return ResourceManager.GetString("Users_Edit", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Users_Email() As String
        Get
            Return ResourceManager.GetString("Users_Email", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Users_EmailForm() As String
        Get
            Return ResourceManager.GetString("Users_EmailForm", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Users_Filter() As String
        Get
            Return ResourceManager.GetString("Users_Filter", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Users_FirstName() As String
        Get
            Return ResourceManager.GetString("Users_FirstName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Users_FirstNameForm() As String
        Get
            Return ResourceManager.GetString("Users_FirstNameForm", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Users_Id() As String
        Get
            Return ResourceManager.GetString("Users_Id", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Users_Name() As String
        Get
            Return ResourceManager.GetString("Users_Name", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Users_NameForm() As String
        Get
            Return ResourceManager.GetString("Users_NameForm", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Users_New() As String
        Get
            Return ResourceManager.GetString("Users_New", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Users_New_ToolTip() As String
        Get
            Return ResourceManager.GetString("Users_New_ToolTip", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Users_PasswordForm() As String
        Get
            Return ResourceManager.GetString("Users_PasswordForm", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Users_PasswordRetryForm() As String
        Get
            Return ResourceManager.GetString("Users_PasswordRetryForm", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Users_PhoneForm() As String
        Get
            Return ResourceManager.GetString("Users_PhoneForm", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Users_UpdateFailure() As String
        Get
            Return ResourceManager.GetString("Users_UpdateFailure", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ValueDisplayName() As String
        Get
            Return ResourceManager.GetString("ValueDisplayName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ValueIsDefault() As String
        Get
            Return ResourceManager.GetString("ValueIsDefault", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ValueMax() As String
        Get
            Return ResourceManager.GetString("ValueMax", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ValueMin() As String
        Get
            Return ResourceManager.GetString("ValueMin", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Values() As String
        Get
            Return ResourceManager.GetString("Values", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ValuesDisplayName() As String
        Get
            Return ResourceManager.GetString("ValuesDisplayName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ValuesImport() As String
        Get
            Return ResourceManager.GetString("ValuesImport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ValuesImport_ColumnDisplay() As String
        Get
            Return ResourceManager.GetString("ValuesImport_ColumnDisplay", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ValuesImport_ColumnValues() As String
        Get
            Return ResourceManager.GetString("ValuesImport_ColumnValues", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ValuesImport_Csv() As String
        Get
            Return ResourceManager.GetString("ValuesImport_Csv", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ValuesImport_Description() As String
        Get
            Return ResourceManager.GetString("ValuesImport_Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ValuesImport_Excel() As String
        Get
            Return ResourceManager.GetString("ValuesImport_Excel", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ValuesImport_Import() As String
        Get
            Return ResourceManager.GetString("ValuesImport_Import", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ValuesImport_SelectFile() As String
        Get
            Return ResourceManager.GetString("ValuesImport_SelectFile", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ValuesImport_Title() As String
        Get
            Return ResourceManager.GetString("ValuesImport_Title", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ValuesValueName() As String
        Get
            Return ResourceManager.GetString("ValuesValueName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ValueTarget() As String
        Get
            Return ResourceManager.GetString("ValueTarget", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Version() As String
        Get
            Return ResourceManager.GetString("Version", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Vertical() As String
        Get
            Return ResourceManager.GetString("Vertical", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Yes() As String
        Get
            Return ResourceManager.GetString("Yes", resourceCulture)
        End Get
    End Property
End Class
