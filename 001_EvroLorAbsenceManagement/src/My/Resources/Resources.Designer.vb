Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("EvroLor.AbsenceManagement.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property Create_ZE_Tables() As String
            Get
                Return ResourceManager.GetString("Create_ZE_Tables", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CreateTable_UeberstundenEintraege() As String
            Get
                Return ResourceManager.GetString("CreateTable_UeberstundenEintraege", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_CheckingTime() As String
            Get
                Return ResourceManager.GetString("ERR_CheckingTime", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_ClearingOrgUnitList() As String
            Get
                Return ResourceManager.GetString("ERR_ClearingOrgUnitList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_DeletingCalendarEntry() As String
            Get
                Return ResourceManager.GetString("ERR_DeletingCalendarEntry", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_DeletingCalendarEntryType() As String
            Get
                Return ResourceManager.GetString("ERR_DeletingCalendarEntryType", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_DeletingDateList() As String
            Get
                Return ResourceManager.GetString("ERR_DeletingDateList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_DeletingHolidayList() As String
            Get
                Return ResourceManager.GetString("ERR_DeletingHolidayList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_DeletingMailMessage() As String
            Get
                Return ResourceManager.GetString("ERR_DeletingMailMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_DeletingOrganisationalUnit() As String
            Get
                Return ResourceManager.GetString("ERR_DeletingOrganisationalUnit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_DeletingProject() As String
            Get
                Return ResourceManager.GetString("ERR_DeletingProject", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_DeletingUserAlias() As String
            Get
                Return ResourceManager.GetString("ERR_DeletingUserAlias", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_DeletingUserFromOrganisationalUnit() As String
            Get
                Return ResourceManager.GetString("ERR_DeletingUserFromOrganisationalUnit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_DeletingVacationList() As String
            Get
                Return ResourceManager.GetString("ERR_DeletingVacationList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_SavingAbsenceType() As String
            Get
                Return ResourceManager.GetString("ERR_SavingAbsenceType", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_SavingDateList() As String
            Get
                Return ResourceManager.GetString("ERR_SavingDateList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_SavingHolidayList() As String
            Get
                Return ResourceManager.GetString("ERR_SavingHolidayList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_SavingParameter() As String
            Get
                Return ResourceManager.GetString("ERR_SavingParameter", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_SavingProject() As String
            Get
                Return ResourceManager.GetString("ERR_SavingProject", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_SavingUser() As String
            Get
                Return ResourceManager.GetString("ERR_SavingUser", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_SavingVacationList() As String
            Get
                Return ResourceManager.GetString("ERR_SavingVacationList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_SettingAuthorisation() As String
            Get
                Return ResourceManager.GetString("ERR_SettingAuthorisation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_SettingCalendarEntry() As String
            Get
                Return ResourceManager.GetString("ERR_SettingCalendarEntry", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_SettingDateListToOrgUnit() As String
            Get
                Return ResourceManager.GetString("ERR_SettingDateListToOrgUnit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_SettingManualOverTimeEntry() As String
            Get
                Return ResourceManager.GetString("ERR_SettingManualOverTimeEntry", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_SettingOrganisationalUnit() As String
            Get
                Return ResourceManager.GetString("ERR_SettingOrganisationalUnit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_SettingSerial() As String
            Get
                Return ResourceManager.GetString("ERR_SettingSerial", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_SettingUserOrganisationUnit() As String
            Get
                Return ResourceManager.GetString("ERR_SettingUserOrganisationUnit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_SettingVacationLimit() As String
            Get
                Return ResourceManager.GetString("ERR_SettingVacationLimit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_SettingWorkDays() As String
            Get
                Return ResourceManager.GetString("ERR_SettingWorkDays", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_UserAttributeSave() As String
            Get
                Return ResourceManager.GetString("ERR_UserAttributeSave", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_UserDeletion() As String
            Get
                Return ResourceManager.GetString("ERR_UserDeletion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LBL_FRAU() As String
            Get
                Return ResourceManager.GetString("LBL_FRAU", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LBL_HERR() As String
            Get
                Return ResourceManager.GetString("LBL_HERR", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LBL_HERR_FRAU() As String
            Get
                Return ResourceManager.GetString("LBL_HERR_FRAU", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MOD_AddOn() As String
            Get
                Return ResourceManager.GetString("MOD_AddOn", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MOD_AlwaysValid() As String
            Get
                Return ResourceManager.GetString("MOD_AlwaysValid", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MOD_PersonalStrength() As String
            Get
                Return ResourceManager.GetString("MOD_PersonalStrength", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MOD_Qualifications() As String
            Get
                Return ResourceManager.GetString("MOD_Qualifications", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MOD_Reminder() As String
            Get
                Return ResourceManager.GetString("MOD_Reminder", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MOD_TimeProjects() As String
            Get
                Return ResourceManager.GetString("MOD_TimeProjects", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MOD_TimeRegistration() As String
            Get
                Return ResourceManager.GetString("MOD_TimeRegistration", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MOD_TimeTypes() As String
            Get
                Return ResourceManager.GetString("MOD_TimeTypes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MOD_WebAccess() As String
            Get
                Return ResourceManager.GetString("MOD_WebAccess", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_AbsenceExclusion() As String
            Get
                Return ResourceManager.GetString("MSG_AbsenceExclusion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_AbsenceExclusionShort() As String
            Get
                Return ResourceManager.GetString("MSG_AbsenceExclusionShort", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_ActiveDirectoryNotFound() As String
            Get
                Return ResourceManager.GetString("MSG_ActiveDirectoryNotFound", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_AlreadyApproved() As String
            Get
                Return ResourceManager.GetString("MSG_AlreadyApproved", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_DeputyCollision() As String
            Get
                Return ResourceManager.GetString("MSG_DeputyCollision", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_DeputyCollisionShort() As String
            Get
                Return ResourceManager.GetString("MSG_DeputyCollisionShort", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_Entry_After_Leaving_Date() As String
            Get
                Return ResourceManager.GetString("MSG_Entry_After_Leaving_Date", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_Entry_Before_Start_Date() As String
            Get
                Return ResourceManager.GetString("MSG_Entry_Before_Start_Date", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_Entry_Collision() As String
            Get
                Return ResourceManager.GetString("MSG_Entry_Collision", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_Entry_Exceeds_Minimum_Overtime() As String
            Get
                Return ResourceManager.GetString("MSG_Entry_Exceeds_Minimum_Overtime", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_EntryDeletedBecauseOfCollision() As String
            Get
                Return ResourceManager.GetString("MSG_EntryDeletedBecauseOfCollision", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_EntryExceedsRemainingLeave() As String
            Get
                Return ResourceManager.GetString("MSG_EntryExceedsRemainingLeave", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_EntryExceedsVacationLimit() As String
            Get
                Return ResourceManager.GetString("MSG_EntryExceedsVacationLimit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_Error() As String
            Get
                Return ResourceManager.GetString("MSG_Error", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_HasBeenInformed() As String
            Get
                Return ResourceManager.GetString("MSG_HasBeenInformed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_Insufficient_Skill_Presence_Dateline() As String
            Get
                Return ResourceManager.GetString("MSG_Insufficient_Skill_Presence_Dateline", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_Insufficient_Skill_Presence_Short() As String
            Get
                Return ResourceManager.GetString("MSG_Insufficient_Skill_Presence_Short", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_Insufficient_Skill_Presence_Short2() As String
            Get
                Return ResourceManager.GetString("MSG_Insufficient_Skill_Presence_Short2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_LoginSuccessful() As String
            Get
                Return ResourceManager.GetString("MSG_LoginSuccessful", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_MaxAbsentCountLimit() As String
            Get
                Return ResourceManager.GetString("MSG_MaxAbsentCountLimit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_MaxAbsentCountLimitDetails() As String
            Get
                Return ResourceManager.GetString("MSG_MaxAbsentCountLimitDetails", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_MinPresentCountLimit() As String
            Get
                Return ResourceManager.GetString("MSG_MinPresentCountLimit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_MinPresentCountLimitDetails() As String
            Get
                Return ResourceManager.GetString("MSG_MinPresentCountLimitDetails", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_NoApproverPresentToday() As String
            Get
                Return ResourceManager.GetString("MSG_NoApproverPresentToday", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_NoRightsForThisAction() As String
            Get
                Return ResourceManager.GetString("MSG_NoRightsForThisAction", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_NoWorkingDayForUser() As String
            Get
                Return ResourceManager.GetString("MSG_NoWorkingDayForUser", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_ProjectCollision() As String
            Get
                Return ResourceManager.GetString("MSG_ProjectCollision", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_ProjectCollisionShort() As String
            Get
                Return ResourceManager.GetString("MSG_ProjectCollisionShort", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_STELLVERTRETER_MUSS_SEIN() As String
            Get
                Return ResourceManager.GetString("MSG_STELLVERTRETER_MUSS_SEIN", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_Substitution_Required() As String
            Get
                Return ResourceManager.GetString("MSG_Substitution_Required", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_SubstitutionLimitExceeded() As String
            Get
                Return ResourceManager.GetString("MSG_SubstitutionLimitExceeded", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_TimeCheckSuccessful() As String
            Get
                Return ResourceManager.GetString("MSG_TimeCheckSuccessful", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_UserAlreadyCheckedIn() As String
            Get
                Return ResourceManager.GetString("MSG_UserAlreadyCheckedIn", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_UserAlreadyCheckedOut() As String
            Get
                Return ResourceManager.GetString("MSG_UserAlreadyCheckedOut", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_UserIsAbsent() As String
            Get
                Return ResourceManager.GetString("MSG_UserIsAbsent", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_UserIsPresent() As String
            Get
                Return ResourceManager.GetString("MSG_UserIsPresent", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_UserUnknown() As String
            Get
                Return ResourceManager.GetString("MSG_UserUnknown", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_VacationLock() As String
            Get
                Return ResourceManager.GetString("MSG_VacationLock", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_WrongPassword() As String
            Get
                Return ResourceManager.GetString("MSG_WrongPassword", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_Year_Locked() As String
            Get
                Return ResourceManager.GetString("MSG_Year_Locked", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgObligatorischeAnzahlStellvertreter() As String
            Get
                Return ResourceManager.GetString("MsgObligatorischeAnzahlStellvertreter", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgObligatorischeAnzahlStellvertreterSoll() As String
            Get
                Return ResourceManager.GetString("MsgObligatorischeAnzahlStellvertreterSoll", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_Add_CalClass_ZEClasses() As String
            Get
                Return ResourceManager.GetString("MSSQL_Add_CalClass_ZEClasses", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_Add_Calculation_PK() As String
            Get
                Return ResourceManager.GetString("MSSQL_Add_Calculation_PK", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddAuthorisation_UM_USR_ALLOW_PRINT() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddAuthorisation_UM_USR_ALLOW_PRINT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddAuthorisation_UM_USR_RESTRICTED_TIMELINE() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddAuthorisation_UM_USR_RESTRICTED_TIMELINE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddAuthorisation_UM_USR_SHOW_DEACTIVATED() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddAuthorisation_UM_USR_SHOW_DEACTIVATED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddField_CarriedLeaveIsModified() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddField_CarriedLeaveIsModified", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddField_ExchangeAddress() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddField_ExchangeAddress", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddField_exchangeStoreID() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddField_exchangeStoreID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddField_ManuallySet() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddField_ManuallySet", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddField_Memo() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddField_Memo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddField_Notes() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddField_Notes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddField_SetByUserID() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddField_SetByUserID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddField_ShowActionLinks() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddField_ShowActionLinks", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddField_SubstitutionLimit() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddField_SubstitutionLimit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddField_SubstitutionLimitAction() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddField_SubstitutionLimitAction", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddField_SubstitutionRequired() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddField_SubstitutionRequired", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddField_SubtractedFromZE() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddField_SubtractedFromZE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddField_UseDaysCalculation() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddField_UseDaysCalculation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddField_ValidCalculation() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddField_ValidCalculation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddFieldApprovalNeeded() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddFieldApprovalNeeded", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddFieldApproveCount() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddFieldApproveCount", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddFieldApproved() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddFieldApproved", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddFieldChangeGuid() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddFieldChangeGuid", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddFieldDeputyApproved() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddFieldDeputyApproved", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddFieldEntryApprovalCount() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddFieldEntryApprovalCount", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddFieldExclusionUserID() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddFieldExclusionUserID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddFieldListData() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddFieldListData", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddFieldUserDefinedApproval() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddFieldUserDefinedApproval", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AddUserZeroUnitAssociation() As String
            Get
                Return ResourceManager.GetString("MSSQL_AddUserZeroUnitAssociation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AdjustVacationLimit1900Values() As String
            Get
                Return ResourceManager.GetString("MSSQL_AdjustVacationLimit1900Values", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterDeleteSkillCategory() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterDeleteSkillCategory", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterGetCalculation() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterGetCalculation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterGetCalendarEntriesByTypeList() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterGetCalendarEntriesByTypeList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterGetCalendarEntriesOfDeputies() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterGetCalendarEntriesOfDeputies", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterGetCalendarEntriesOfUsers() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterGetCalendarEntriesOfUsers", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterGetCalendarEntryByID() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterGetCalendarEntryByID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterGetCalendarEntryTypes() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterGetCalendarEntryTypes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterGetDeletedUserList() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterGetDeletedUserList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterGetEntriesForCurrentView() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterGetEntriesForCurrentView", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterGetHolidays() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterGetHolidays", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AltergetOrganisationalUnitAuthorisation() As String
            Get
                Return ResourceManager.GetString("MSSQL_AltergetOrganisationalUnitAuthorisation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterGetOvertimeEntriesOfUser() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterGetOvertimeEntriesOfUser", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterGetOvertimeEntriesOfUsers() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterGetOvertimeEntriesOfUsers", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterGetPlugins() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterGetPlugins", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterGetPluginUserConfig() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterGetPluginUserConfig", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterGetReportsCalendarEntriesOfUser() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterGetReportsCalendarEntriesOfUser", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterGetReportsCalendarEntry() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterGetReportsCalendarEntry", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterGetUser() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterGetUser", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterGetUserByLoginData() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterGetUserByLoginData", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterGetUserList() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterGetUserList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterGetUserListByName() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterGetUserListByName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterSetCalculation() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterSetCalculation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterSetCalendarEntry() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterSetCalendarEntry", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterSetCalendarEntryType() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterSetCalendarEntryType", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterSetPlugin() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterSetPlugin", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterSetPluginUserConfig() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterSetPluginUserConfig", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterSetSkill() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterSetSkill", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterSetUser() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterSetUser", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterSetUserMailMessage() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterSetUserMailMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_AlterSetVacationLimit() As String
            Get
                Return ResourceManager.GetString("MSSQL_AlterSetVacationLimit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CheckCreateStoredProcedure() As String
            Get
                Return ResourceManager.GetString("MSSQL_CheckCreateStoredProcedure", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CheckExtendedNotification() As String
            Get
                Return ResourceManager.GetString("MSSQL_CheckExtendedNotification", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CheckFieldCalculatedChargeInDays() As String
            Get
                Return ResourceManager.GetString("MSSQL_CheckFieldCalculatedChargeInDays", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CheckFieldChangeGuid() As String
            Get
                Return ResourceManager.GetString("MSSQL_CheckFieldChangeGuid", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CheckFieldExchangeSyncOwnInPersonal() As String
            Get
                Return ResourceManager.GetString("MSSQL_CheckFieldExchangeSyncOwnInPersonal", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CheckFieldExtraLeaveComment() As String
            Get
                Return ResourceManager.GetString("MSSQL_CheckFieldExtraLeaveComment", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CheckFieldImported() As String
            Get
                Return ResourceManager.GetString("MSSQL_CheckFieldImported", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CheckFieldLeavePaidBeforeExpiry() As String
            Get
                Return ResourceManager.GetString("MSSQL_CheckFieldLeavePaidBeforeExpiry", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CheckFieldsCalendarEntryType_v1_2() As String
            Get
                Return ResourceManager.GetString("MSSQL_CheckFieldsCalendarEntryType_v1_2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CheckMSGApplied() As String
            Get
                Return ResourceManager.GetString("MSSQL_CheckMSGApplied", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CheckRestSession() As String
            Get
                Return ResourceManager.GetString("MSSQL_CheckRestSession", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CheckTableLicense() As String
            Get
                Return ResourceManager.GetString("MSSQL_CheckTableLicense", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CheckTypeCancelApplication() As String
            Get
                Return ResourceManager.GetString("MSSQL_CheckTypeCancelApplication", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CheckYearLock() As String
            Get
                Return ResourceManager.GetString("MSSQL_CheckYearLock", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_ClearOrganisationalUnitDateLists() As String
            Get
                Return ResourceManager.GetString("MSSQL_ClearOrganisationalUnitDateLists", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_ClearVacationExpiryDate() As String
            Get
                Return ResourceManager.GetString("MSSQL_ClearVacationExpiryDate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CopyEntryWithID() As String
            Get
                Return ResourceManager.GetString("MSSQL_CopyEntryWithID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CreateCalculation() As String
            Get
                Return ResourceManager.GetString("MSSQL_CreateCalculation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CreateExtendedNotification() As String
            Get
                Return ResourceManager.GetString("MSSQL_CreateExtendedNotification", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CreateGetCalendarEntriesOfDeputies() As String
            Get
                Return ResourceManager.GetString("MSSQL_CreateGetCalendarEntriesOfDeputies", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CreatePlugin() As String
            Get
                Return ResourceManager.GetString("MSSQL_CreatePlugin", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CreatePluginUserConfig() As String
            Get
                Return ResourceManager.GetString("MSSQL_CreatePluginUserConfig", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CreateRESTSession() As String
            Get
                Return ResourceManager.GetString("MSSQL_CreateRESTSession", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CreateTableLicense() As String
            Get
                Return ResourceManager.GetString("MSSQL_CreateTableLicense", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CreateUserSetting() As String
            Get
                Return ResourceManager.GetString("MSSQL_CreateUserSetting", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_CreateYearLock() As String
            Get
                Return ResourceManager.GetString("MSSQL_CreateYearLock", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_DeleteCalendarEntry() As String
            Get
                Return ResourceManager.GetString("MSSQL_DeleteCalendarEntry", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_DeleteCalendarEntryDays() As String
            Get
                Return ResourceManager.GetString("MSSQL_DeleteCalendarEntryDays", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_DeleteCalendarEntrySettingOfUser() As String
            Get
                Return ResourceManager.GetString("MSSQL_DeleteCalendarEntrySettingOfUser", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_DeleteCalendarEntryType() As String
            Get
                Return ResourceManager.GetString("MSSQL_DeleteCalendarEntryType", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_DeleteCustomAttribute() As String
            Get
                Return ResourceManager.GetString("MSSQL_DeleteCustomAttribute", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_DeleteDateList() As String
            Get
                Return ResourceManager.GetString("MSSQL_DeleteDateList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_DeleteOrganisationalUnit() As String
            Get
                Return ResourceManager.GetString("MSSQL_DeleteOrganisationalUnit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_DeleteOrganisationalUnitWorkDays() As String
            Get
                Return ResourceManager.GetString("MSSQL_DeleteOrganisationalUnitWorkDays", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_DeleteSkill() As String
            Get
                Return ResourceManager.GetString("MSSQL_DeleteSkill", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_DeleteSkillCategory() As String
            Get
                Return ResourceManager.GetString("MSSQL_DeleteSkillCategory", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_DeleteUser() As String
            Get
                Return ResourceManager.GetString("MSSQL_DeleteUser", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_DeleteUserAlias() As String
            Get
                Return ResourceManager.GetString("MSSQL_DeleteUserAlias", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_DeleteUserFromOrganisationalUnit() As String
            Get
                Return ResourceManager.GetString("MSSQL_DeleteUserFromOrganisationalUnit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_DeleteUserMailMessage() As String
            Get
                Return ResourceManager.GetString("MSSQL_DeleteUserMailMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_DeleteUserWorkDays() As String
            Get
                Return ResourceManager.GetString("MSSQL_DeleteUserWorkDays", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_DeleteVacationLimit() As String
            Get
                Return ResourceManager.GetString("MSSQL_DeleteVacationLimit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_FixNewYear() As String
            Get
                Return ResourceManager.GetString("MSSQL_FixNewYear", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetActiveUserCount() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetActiveUserCount", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetAdminPassword() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetAdminPassword", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetAnnualLeave() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetAnnualLeave", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetAttributeList() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetAttributeList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetCalculation() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetCalculation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetCalendarDateByID() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetCalendarDateByID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetCalendarEntriesByTypeList() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetCalendarEntriesByTypeList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetCalendarEntriesOfDeputies() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetCalendarEntriesOfDeputies", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetCalendarEntriesOfUsers() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetCalendarEntriesOfUsers", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetCalendarEntriesOfUsersWithInv() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetCalendarEntriesOfUsersWithInv", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetCalendarEntriesYearsList() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetCalendarEntriesYearsList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetCalendarEntryByID() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetCalendarEntryByID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetCalendarEntryChangeTypes() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetCalendarEntryChangeTypes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetCalendarEntryDaysFlags() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetCalendarEntryDaysFlags", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetCalendarEntryIDsByCalculationFlags() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetCalendarEntryIDsByCalculationFlags", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetCalendarEntrySerialID() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetCalendarEntrySerialID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetCalendarEntryTypeApprovalSettingsOfUser() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetCalendarEntryTypeApprovalSettingsOfUser", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetCalendarEntryTypes() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetCalendarEntryTypes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetCalEntryChangesSince() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetCalEntryChangesSince", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetDateList() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetDateList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetDeletedUserList() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetDeletedUserList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetEntriesForCurrentView() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetEntriesForCurrentView", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetExtraLeaveComment() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetExtraLeaveComment", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetFirstCalendarEntryCreateChangeDate() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetFirstCalendarEntryCreateChangeDate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetFirstCalendarEntryTimeStamp() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetFirstCalendarEntryTimeStamp", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetGlobalParameter() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetGlobalParameter", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetHolidays() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetHolidays", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetHolidaysByUserID() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetHolidaysByUserID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetLastEntryChange() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetLastEntryChange", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetLastUserCheckTime() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetLastUserCheckTime", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetLeaveExpiration() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetLeaveExpiration", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetOrganisationalUnitAuthorisation() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetOrganisationalUnitAuthorisation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetOrganisationalUnitList() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetOrganisationalUnitList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetOrganisationalUnitListOfUser() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetOrganisationalUnitListOfUser", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetOrganisationalUnitWorkDays() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetOrganisationalUnitWorkDays", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetOrganisationName() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetOrganisationName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetOvertimeEntriesOfUser() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetOvertimeEntriesOfUser", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetOvertimeEntriesOfUsers() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetOvertimeEntriesOfUsers", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetOverTimeLeaveOfPrevYear() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetOverTimeLeaveOfPrevYear", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetParentOrganisationalUnitLight() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetParentOrganisationalUnitLight", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetPassiveUserCount() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetPassiveUserCount", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetPlugins() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetPlugins", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetPluginUserConfig() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetPluginUserConfig", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetProjects() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetProjects", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetProjectUsers() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetProjectUsers", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetRightsList() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetRightsList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetSkillCategories() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetSkillCategories", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetSkillDistribution() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetSkillDistribution", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetSkills() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetSkills", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetSyncedEntries() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetSyncedEntries", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetTextTemplate() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetTextTemplate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUnsyncedEntries() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUnsyncedEntries", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUser() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUser", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUserAttributePredefinedValues() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUserAttributePredefinedValues", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUserAttributes() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUserAttributes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUserAuthorisation() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUserAuthorisation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUserByExchangeID() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUserByExchangeID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUserByLoginData() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUserByLoginData", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUserByWindowsID() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUserByWindowsID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUserDefinedDateLists() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUserDefinedDateLists", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUserDefinedDateListsOfOrganisationalUnit() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUserDefinedDateListsOfOrganisationalUnit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUserInboxMessages() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUserInboxMessages", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUserList() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUserList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUserListByLevelAndType() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUserListByLevelAndType", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUserListByName() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUserListByName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUserListForCalendarAllUnits() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUserListForCalendarAllUnits", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUserMemo() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUserMemo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUserMessagesByCalEntry() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUserMessagesByCalEntry", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUserOutboxMessages() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUserOutboxMessages", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUserProjects() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUserProjects", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUsersForLicenseStatistics() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUsersForLicenseStatistics", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUserSkills() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUserSkills", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUserUnsentMessages() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUserUnsentMessages", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUserUnsentMessagesOfUser() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUserUnsentMessagesOfUser", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetUserWorkDays() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetUserWorkDays", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetVacationLimit() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetVacationLimit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_GetVacationNote() As String
            Get
                Return ResourceManager.GetString("MSSQL_GetVacationNote", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_IsManualVacationData() As String
            Get
                Return ResourceManager.GetString("MSSQL_IsManualVacationData", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_IsManualVacationExpiryDate() As String
            Get
                Return ResourceManager.GetString("MSSQL_IsManualVacationExpiryDate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_MarkManuallySet() As String
            Get
                Return ResourceManager.GetString("MSSQL_MarkManuallySet", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SaveMemo() As String
            Get
                Return ResourceManager.GetString("MSSQL_SaveMemo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetAdminPassword() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetAdminPassword", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetAnnualLeave() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetAnnualLeave", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetAnnualLeaveExpiration() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetAnnualLeaveExpiration", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetAnnualPaidLeave() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetAnnualPaidLeave", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetAnnualPaidLeaveBeforeExp() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetAnnualPaidLeaveBeforeExp", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetAnnualSpecialLeave() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetAnnualSpecialLeave", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetCalculation() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetCalculation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetCalendarEntry() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetCalendarEntry", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetCalendarEntryApprovalSetting() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetCalendarEntryApprovalSetting", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetCalendarEntryDaysFlags() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetCalendarEntryDaysFlags", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetCalendarEntrySyncStatus() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetCalendarEntrySyncStatus", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetCalendarEntryType() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetCalendarEntryType", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetCustomAttribute() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetCustomAttribute", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetCustomField() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetCustomField", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetCustomFieldByEntryID() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetCustomFieldByEntryID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetDateList() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetDateList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetDateListToOrganisationalUnit() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetDateListToOrganisationalUnit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetExtendedNotification() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetExtendedNotification", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetGlobalParameter() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetGlobalParameter", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetManualOverTimeEntry() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetManualOverTimeEntry", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetOrganisationalUnit() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetOrganisationalUnit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetOrganisationalUnitWorkDay() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetOrganisationalUnitWorkDay", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetOrganisationName() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetOrganisationName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetOrgUnitAuthorisation() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetOrgUnitAuthorisation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetPlugin() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetPlugin", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetPluginUserConfig() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetPluginUserConfig", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetPrevLeave() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetPrevLeave", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetPrevOverTimeLeave() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetPrevOverTimeLeave", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetRecalculationStatus() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetRecalculationStatus", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetRESTSession() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetRESTSession", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetSerialCalendarEntry() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetSerialCalendarEntry", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetSerialCalendarEntrySerialID() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetSerialCalendarEntrySerialID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetSkill() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetSkill", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetSkillCategory() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetSkillCategory", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetUser() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetUser", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetUserActionLog() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetUserActionLog", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetUserAttribute() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetUserAttribute", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetUserAttributeByName() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetUserAttributeByName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetUserAuthorisation() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetUserAuthorisation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetUserCheckTime() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetUserCheckTime", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetUserHolidayList() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetUserHolidayList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetUserMailMessage() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetUserMailMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetUserMailMessageSent() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetUserMailMessageSent", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetUserMessageRead() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetUserMessageRead", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetUserOld() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetUserOld", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetUserOrganisationalUnit() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetUserOrganisationalUnit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetUserSettings() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetUserSettings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetUserSkill() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetUserSkill", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetUserWorkDay() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetUserWorkDay", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetVacationExpiryDate() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetVacationExpiryDate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetVacationLimit() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetVacationLimit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetVacationNote() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetVacationNote", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_SetYearLock() As String
            Get
                Return ResourceManager.GetString("MSSQL_SetYearLock", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_TreeSearchFull() As String
            Get
                Return ResourceManager.GetString("MSSQL_TreeSearchFull", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_Update_Mail_Templates() As String
            Get
                Return ResourceManager.GetString("MSSQL_Update_Mail_Templates", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateAuthDescription() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateAuthDescription", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateCalculatedChargeInDays01GetCalendarEntriesOfUsers() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateCalculatedChargeInDays01GetCalendarEntriesOfUsers", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateCalculatedChargeInDays02GetCalendarEntriesOfDeputies() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateCalculatedChargeInDays02GetCalendarEntriesOfDeputies", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateCalculatedChargeInDays03GetCalendarEntriesByTypeList() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateCalculatedChargeInDays03GetCalendarEntriesByTypeList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateField_SubstitutionLimit() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateField_SubstitutionLimit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateField_SubstitutionLimitAction() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateField_SubstitutionLimitAction", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateField_SubstitutionRequired() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateField_SubstitutionRequired", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateFieldApprovalNeeded() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateFieldApprovalNeeded", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateFieldApproveCount() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateFieldApproveCount", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateFieldApproved() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateFieldApproved", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateFieldCalculatedChargeInDays() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateFieldCalculatedChargeInDays", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateFieldClass() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateFieldClass", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateFieldDeputyApproved() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateFieldDeputyApproved", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateFieldEntryApprovalCount() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateFieldEntryApprovalCount", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateFieldExchangeSyncOwnInPersonal() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateFieldExchangeSyncOwnInPersonal", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateFieldExclusionUserID() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateFieldExclusionUserID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateFieldExtraLeaveComment() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateFieldExtraLeaveComment", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateFieldImported() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateFieldImported", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateFieldLeavePaidBeforeExpiry() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateFieldLeavePaidBeforeExpiry", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateFieldManuallySet() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateFieldManuallySet", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateFieldsCalendarEntryType_v1_2() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateFieldsCalendarEntryType_v1_2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateFieldSetByUserID() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateFieldSetByUserID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateFieldsValidAndUseDays() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateFieldsValidAndUseDays", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateFieldUseDaysCalculation() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateFieldUseDaysCalculation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateFieldUserDefinedApproval() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateFieldUserDefinedApproval", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateFieldValidCalculation() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateFieldValidCalculation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateIndexCalculationCalendarEntryID() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateIndexCalculationCalendarEntryID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateIndexCalendarEntry() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateIndexCalendarEntry", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateIndexCalendarEntryChange() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateIndexCalendarEntryChange", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateIndexCalenderEntryChangeID() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateIndexCalenderEntryChangeID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateIndexUserAttribute() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateIndexUserAttribute", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateMSGApplied() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateMSGApplied", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateSubstitutionLimitActionConstraint() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateSubstitutionLimitActionConstraint", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateSubstitutionLimitConstraint() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateSubstitutionLimitConstraint", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateSubstitutionRequiredConstraint() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateSubstitutionRequiredConstraint", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateTypeCancelApplication() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateTypeCancelApplication", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateTypeDeputyApproval() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateTypeDeputyApproval", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateTypeDeputyDisapproval() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateTypeDeputyDisapproval", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateTypePartialApproval() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateTypePartialApproval", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateTypeRecalculation() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateTypeRecalculation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpdateUser_ExchOwnInPublic() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpdateUser_ExchOwnInPublic", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpsertDefaultVacationLimit() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpsertDefaultVacationLimit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpsertRegionCalendarDate() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpsertRegionCalendarDate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpsertRegionDateList() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpsertRegionDateList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_UpsertVacationLimit() As String
            Get
                Return ResourceManager.GetString("MSSQL_UpsertVacationLimit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSSQL_YearHasEntries() As String
            Get
                Return ResourceManager.GetString("MSSQL_YearHasEntries", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NOT_AUTHORIZED_TO_WEB() As String
            Get
                Return ResourceManager.GetString("NOT_AUTHORIZED_TO_WEB", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Script_AlterTable_TimeTableAutoWorktime() As String
            Get
                Return ResourceManager.GetString("Script_AlterTable_TimeTableAutoWorktime", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Script_AlterTable_TimeTableUserState_StoredCustomer() As String
            Get
                Return ResourceManager.GetString("Script_AlterTable_TimeTableUserState_StoredCustomer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Script_CreateTable_AutoPauseDeduct() As String
            Get
                Return ResourceManager.GetString("Script_CreateTable_AutoPauseDeduct", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Script_CreateTable_AutoWorktime() As String
            Get
                Return ResourceManager.GetString("Script_CreateTable_AutoWorktime", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Script_CreateTable_WaWi() As String
            Get
                Return ResourceManager.GetString("Script_CreateTable_WaWi", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Script_InsertInto_KundeNone() As String
            Get
                Return ResourceManager.GetString("Script_InsertInto_KundeNone", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_Absent() As String
            Get
                Return ResourceManager.GetString("WORD_Absent", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_AllDay() As String
            Get
                Return ResourceManager.GetString("WORD_AllDay", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_AM() As String
            Get
                Return ResourceManager.GetString("WORD_AM", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_AppliesTo() As String
            Get
                Return ResourceManager.GetString("WORD_AppliesTo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_CalStatus_CREATE() As String
            Get
                Return ResourceManager.GetString("WORD_CalStatus_CREATE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_ChargeValueInDays() As String
            Get
                Return ResourceManager.GetString("WORD_ChargeValueInDays", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_Comment() As String
            Get
                Return ResourceManager.GetString("WORD_Comment", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_COMPLEX() As String
            Get
                Return ResourceManager.GetString("WORD_COMPLEX", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_DayTime() As String
            Get
                Return ResourceManager.GetString("WORD_DayTime", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_Deputy() As String
            Get
                Return ResourceManager.GetString("WORD_Deputy", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_End() As String
            Get
                Return ResourceManager.GetString("WORD_End", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_FIXED_DATE() As String
            Get
                Return ResourceManager.GetString("WORD_FIXED_DATE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_Hours() As String
            Get
                Return ResourceManager.GetString("WORD_Hours", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_Information() As String
            Get
                Return ResourceManager.GetString("WORD_Information", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_NO() As String
            Get
                Return ResourceManager.GetString("WORD_NO", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_Overtime_Available() As String
            Get
                Return ResourceManager.GetString("WORD_Overtime_Available", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_Personalnumber() As String
            Get
                Return ResourceManager.GetString("WORD_Personalnumber", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_PM() As String
            Get
                Return ResourceManager.GetString("WORD_PM", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_Present() As String
            Get
                Return ResourceManager.GetString("WORD_Present", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_RELATED_TO_EASTER() As String
            Get
                Return ResourceManager.GetString("WORD_RELATED_TO_EASTER", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_RELATED_TO_OTHER() As String
            Get
                Return ResourceManager.GetString("WORD_RELATED_TO_OTHER", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_Remaining_Leave() As String
            Get
                Return ResourceManager.GetString("WORD_Remaining_Leave", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_ROTATION() As String
            Get
                Return ResourceManager.GetString("WORD_ROTATION", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_StandaloneMode() As String
            Get
                Return ResourceManager.GetString("WORD_StandaloneMode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_Start() As String
            Get
                Return ResourceManager.GetString("WORD_Start", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_TotalWeekDays() As String
            Get
                Return ResourceManager.GetString("WORD_TotalWeekDays", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_Type() As String
            Get
                Return ResourceManager.GetString("WORD_Type", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_UDF_list() As String
            Get
                Return ResourceManager.GetString("WORD_UDF_list", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_UDF_numeric() As String
            Get
                Return ResourceManager.GetString("WORD_UDF_numeric", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_UDF_text() As String
            Get
                Return ResourceManager.GetString("WORD_UDF_text", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_UNASSIGNED() As String
            Get
                Return ResourceManager.GetString("WORD_UNASSIGNED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_YES() As String
            Get
                Return ResourceManager.GetString("WORD_YES", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORD_YES_HALF() As String
            Get
                Return ResourceManager.GetString("WORD_YES_HALF", resourceCulture)
            End Get
        End Property

    End Module
End Namespace
