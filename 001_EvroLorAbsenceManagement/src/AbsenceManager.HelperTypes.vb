' Holds plain data and helper types used around absence management: per-user day information, a
' cached value record for calendar entries, the outcome of collision checks, license details
' parsed from a text block, and custom field definitions. LicDetails reads license text line by
' line and fills a LicModuleList of LicModule items, which callers later search by product name
' through GetLicense. EntryValueCacheItem derives its Approved flag from the sequence of statuses
' assigned to LastChangeStatus, so the order of assignments matters. CollisionTestResults reduces
' a list of CalendarEntryCollision objects to an overall warning level and to whether error
' collisions may be adjusted.
Imports System.Drawing
Imports System.Data.SqlClient
Imports System.IO
Imports EvroLor.UserManagement
Imports EvroLor.DataManagement
Imports EvroLor.Utils
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports Zeiterfassung.DataAccess
Imports System.ComponentModel
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo
Imports SCS = Microsoft.SqlServer.Management.Common
Imports SMO = Microsoft.SqlServer.Management.Smo

Partial Public Class AbsenceManager

    Public Delegate Sub SendMailEventHandler()
    ''' <summary>
    ''' Callback signature carrying two counts, actual and total, so a handler can report progress
    ''' as actual out of total.
    ''' </summary>
    Public Delegate Sub UpdateDbProgressEventHandler(actual As Integer, total As Integer)

End Class

''' <summary>
''' Plain data record for one user over the span InfoStartDate to InfoEndDate; it has no logic, so
''' consistency between flags such as IsAbsent, IsWorkDay and IsHoliday rests on whoever fills it.
''' </summary>
Public Class UserDayInformation
    Public Property User As AbsenceUser
    Public Property InfoStartDate As DateTime
    Public Property InfoEndDate As DateTime
    Public Property IsAbsent As Boolean
    Public Property IsWorkDay As Boolean
    Public Property IsHoliday As Boolean
    Public Property HolidayDate As CalendarDate
    Public Property Reason As String
    Public Property CalEntry As CalendarEntry
End Class

''' <summary>
''' Per-entry cache of leave and overtime values split by year, plus approval state derived from
''' status changes; declared Friend, so it is visible only inside this assembly.
''' </summary>
Friend Class EntryValueCacheItem

    Private _lastPlanStatus As String
    ''' <summary>
    ''' _lastChangeStatus starts empty while _lastPlanStatus starts as Nothing; in Visual Basic
    ''' string comparison Nothing equals an empty string, so the first APPROVAL assignment counts as
    ''' a change into approval.
    ''' </summary>
    Private _lastChangeStatus As String = String.Empty
    Private _approved As Boolean
    Private _EntryLeaveValue As Decimal
    Private _EntryLeaveValueStartYear As Decimal
    Private _EntryLeaveValueEndYear As Decimal
    Private _EntryOvertimeValueMinutes As Integer
    Private _StartYear As Integer
    Private _EndYear As Integer
    Private _IsOvertime As Boolean

    Public Property EntryLeaveValue As Decimal
        Get
            Return _EntryLeaveValue
        End Get
        Set(ByVal value As Decimal)
            _EntryLeaveValue = value
        End Set
    End Property

    Public Property EntryLeaveValueStartYear As Decimal
        Get
            Return _EntryLeaveValueStartYear
        End Get
        Set(ByVal value As Decimal)
            _EntryLeaveValueStartYear = value
        End Set
    End Property

    Public Property EntryLeaveValueEndYear As Decimal
        Get
            Return _EntryLeaveValueEndYear
        End Get
        Set(ByVal value As Decimal)
            _EntryLeaveValueEndYear = value
        End Set
    End Property

    Public Property EntryOvertimeValueMinutes As Integer
        Get
            Return _EntryOvertimeValueMinutes
        End Get
        Set(ByVal value As Integer)
            _EntryOvertimeValueMinutes = value
        End Set
    End Property

    Public Property StartYear As Integer
        Get
            Return _StartYear
        End Get
        Set(ByVal value As Integer)
            _StartYear = value
        End Set
    End Property

    Public Property EndYear As Integer
        Get
            Return _EndYear
        End Get
        Set(ByVal value As Integer)
            _EndYear = value
        End Set
    End Property

    Public Property IsOvertime As Boolean
        Get
            Return _IsOvertime
        End Get
        Set(ByVal value As Boolean)
            _IsOvertime = value
        End Set
    End Property

    Public Property LastChangeStatus As String
        Get
            Return _lastChangeStatus
        End Get
        Set(ByVal value As String)
            _lastChangeStatus = value
            ' Only these three statuses update approval state; any other text is stored but leaves
            ' _approved and _lastPlanStatus untouched, so an unrelated status between PLAN and
            ' APPROVAL does not stop the approval from registering.
            If _lastChangeStatus = "APPROVAL" OrElse _lastChangeStatus = "APPLICATION" OrElse _lastChangeStatus = "PLAN" Then
                ' Approved turns True only on a transition into APPROVAL: PLAN then APPROVAL gives
                ' True, but APPROVAL then APPROVAL gives False because the remembered plan status
                ' was already APPROVAL; APPLICATION or PLAN always reset it to False.
                If (_lastPlanStatus <> "APPROVAL") AndAlso _lastChangeStatus = "APPROVAL" Then
                    _approved = True
                Else
                    _approved = False
                End If
                ' Remembering the last plan status is what lets a repeated APPROVAL be told apart
                ' from a fresh one.
                _lastPlanStatus = _lastChangeStatus
            End If
        End Set
    End Property

    Public ReadOnly Property Approved As Boolean
        Get
            Return _approved
        End Get
    End Property

    ''' <summary>
    ''' True when the entry spans a year boundary; with both years left at their default of zero it
    ''' is False.
    ''' </summary>
    Public ReadOnly Property IsOverYearEntry As Boolean
        Get
            Return StartYear <> EndYear
        End Get
    End Property


    Public Sub New()

    End Sub

    ''' <summary>
    ''' Assigning through the LastChangeStatus property runs the approval logic, so passing APPROVAL
    ''' here yields Approved True while the default empty status leaves it False. Start and end
    ''' years are not set here and stay zero until assigned.
    ''' </summary>
    Public Sub New(isOvertime As Boolean, Optional leaveValue As Decimal = 0, Optional OvertimeValueMinutes As Integer = 0, Optional changeStatus As String = "")
        Me.New()
        Me.IsOvertime = isOvertime
        EntryLeaveValue = leaveValue
        EntryOvertimeValueMinutes = OvertimeValueMinutes
        Me.LastChangeStatus = changeStatus
    End Sub

    ''' <summary>
    ''' Returns the end-year share only when asked for the end year of an entry that began in an
    ''' earlier year; e.g. StartYear Y, EndYear Y+1 and year Y+1 give EntryLeaveValueEndYear, while
    ''' year Y, or any year of a single-year entry, gives the full EntryLeaveValue.
    ''' EntryLeaveValueStartYear is not read here.
    ''' </summary>
    Public Function GetYearsLeave(year As Integer) As Decimal
        If year = EndYear AndAlso StartYear < year Then
            Return EntryLeaveValueEndYear
        Else
            Return EntryLeaveValue
        End If
    End Function
End Class

''' <summary>
''' Wraps a list of CalendarEntryCollision results and derives its summary values from that list on
''' every read, so changes to the list show up immediately.
''' </summary>
Public Class CollisionTestResults
    Private _EntryCollisions As List(Of CalendarEntryCollision)

    Public ReadOnly Property HighestWarnLevel As EntryCreationWarningLevel
        Get
            ' Starts at NoWarning, so an empty list yields NoWarning; an Error collision returns
            ' at once, and other levels are merged with a bitwise Or, so distinct flag values
            ' accumulate rather than the largest one winning.
            Dim level As EntryCreationWarningLevel = EntryCreationWarningLevel.NoWarning
            For Each coll As CalendarEntryCollision In EntryCollisions
                Select Case coll.CollisionLevel
                    Case EntryCreationWarningLevel.Error
                        Return EntryCreationWarningLevel.Error
                    Case Else
                        level = level Or coll.CollisionLevel
                End Select
            Next

            Return level
        End Get
    End Property

    ''' <summary>
    ''' True only when at least one Error collision exists and every Error collision is adjustable;
    ''' non-error collisions never affect the result, and an empty list gives False.
    ''' </summary>
    Public ReadOnly Property MayAdjustCollision As Boolean
        Get
            'check, if a collision with error level exists
            If (EntryCollisions.Exists(Function(coll) coll.CollisionLevel = EntryCreationWarningLevel.Error)) Then
                'check, if one of those collisions is not adjustable
                If (Not EntryCollisions.Exists(Function(coll) coll.CollisionLevel = EntryCreationWarningLevel.Error AndAlso Not coll.Adjustable)) Then
                    'if no collision with error level exists that is not adjustable, adjusting may be authorized
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' The setter accepts any list, including Nothing; the constructor's empty list keeps the
    ''' summary properties usable, but after assigning Nothing their next read throws because the
    ''' list is enumerated.
    ''' </summary>
    Public Property EntryCollisions As List(Of CalendarEntryCollision)
        Get
            Return _EntryCollisions
        End Get
        Set(value As List(Of CalendarEntryCollision))
            _EntryCollisions = value
        End Set
    End Property

    Public Sub New()
        EntryCollisions = New List(Of CalendarEntryCollision)
    End Sub
End Class

''' <summary>
''' Holds the organisation name and the licensed modules parsed from a line-based license text;
''' OrgName stays DEMO unless the text sets it.
''' </summary>
Public Class LicDetails
    Private _orgName As String = "DEMO"
    Private _licList As New LicModuleList

    Public Property OrgName As String
        Get
            Return _orgName
        End Get
        Set(value As String)
            _orgName = value
        End Set
    End Property

    Public Property LicList As LicModuleList
        Get
            Return _licList
        End Get
        Set(value As LicModuleList)
            _licList = value
        End Set
    End Property

    ''' <summary>
    ''' Without license text the list holds a single LicModule carrying only its field defaults.
    ''' </summary>
    Public Sub New()
        _licList.Add(New LicModule)
    End Sub

    Public Sub New(licStr As String)

        ' Nothing or empty text gives the same result as the parameterless constructor: one
        ' default module.
        If licStr Is Nothing OrElse licStr = String.Empty Then
            _licList.Add(New LicModule())
            Exit Sub
        End If


        Dim lsr As New StringReader(licStr)
        Dim licLstn As New List(Of String)

        ' Collects lines only up to the first empty line or the end of text, so anything after a
        ' blank line is ignored.
        Dim tmp = lsr.ReadLine
        While tmp IsNot Nothing AndAlso tmp <> String.Empty
            licLstn.Add(tmp)
            tmp = lsr.ReadLine
        End While

        Dim i As Integer = 0
        ' Every collected line is compared with the section markers; lines already read through j
        ' are visited again by i but are passed over unless they match a marker.
        For i = 0 To licLstn.Count - 1
            Select Case licLstn(i)
                ' This marker adds one default module and ends the constructor, so no line after
                ' it is processed.
                Case "=UrlaubsManager5="
                    Dim entTeilmod As New LicModule
                    _licList.Add(entTeilmod)
                    Exit Sub
                ' This section adds two modules: a default module and a time registration add-on.
                Case "=Zeiterfassung="
                    Dim entZeiterfTeilmod As New LicModule
                    _licList.Add(entZeiterfTeilmod)
                    Dim zeiterfTeilmod As New LicModule
                    zeiterfTeilmod.Product = My.Resources.MOD_TimeRegistration
                    zeiterfTeilmod.LicenseType = My.Resources.MOD_AddOn
                    Dim j As Integer = i + 1
                    ' Four lines after the marker are skipped unread before the optional validity
                    ' tags are looked for.
                    j = j + 4
                    ' Each optional field is a tag line followed by its value line; j moves past
                    ' both only when the tag matches, so tags must appear in this fixed order.
                    ' Boolean.Parse and Date.Parse throw on malformed values, and indexing past
                    ' the last collected line throws ArgumentOutOfRangeException.
                    If licLstn(j) = "#ZeiterfValidityAlways#" Then
                        j = j + 1
                        zeiterfTeilmod.UM4ValidityAlways = Boolean.Parse(licLstn(j))
                        j = j + 1
                    End If
                    If licLstn(j) = "#ZeiterfValidityLimit#" Then
                        j = j + 1
                        zeiterfTeilmod.UM4ValidityLimit = Date.Parse(licLstn(j))
                        j = j + 1
                    End If
                    _licList.Add(zeiterfTeilmod)
                Case "=UrlaubsManager4="
                    Dim entTeilmod As New LicModule
                    Dim j As Integer = i + 1
                    ' The product name is the marker text itself, which equals the LicModule
                    ' default, so GetLicense with this marker also finds modules created with
                    ' defaults.
                    entTeilmod.Product = licLstn(i)
                    If licLstn(j) = "#OrgName#" Then
                        j = j + 1
                        OrgName = licLstn(j)
                        j = j + 1
                    End If
                    If licLstn(j) = "#LicenseType#" Then
                        j = j + 1
                        entTeilmod.LicenseType = licLstn(j)
                        j = j + 1
                    End If
                    If licLstn(j) = "#Standalone#" Then
                        j = j + 1
                        entTeilmod.Standalone = Boolean.Parse(licLstn(j))
                        j = j + 1
                    End If
                    If licLstn(j) = "#ActiveUsers#" Then
                        j = j + 1
                        entTeilmod.ActiveUsers = Integer.Parse(licLstn(j))
                        j = j + 1
                    End If
                    'if the following is #PasiveUsers#,it comes from an older lic version and will be ignored.
                    If licLstn(j) = "#PasiveUsers#" Then
                        j = j + 2
                    End If
                    If licLstn(j) = "#UM4ValidityAlways#" Then
                        j = j + 1
                        entTeilmod.UM4ValidityAlways = Boolean.Parse(licLstn(j))
                        j = j + 1
                    End If
                    If licLstn(j) = "#UM4ValidityLimit#" Then
                        j = j + 1
                        entTeilmod.UM4ValidityLimit = Date.Parse(licLstn(j))
                        j = j + 1
                    End If
                    _licList.Add(entTeilmod)
                Case "=Personnel="
                    Dim zeiterfTeilmod As New LicModule
                    zeiterfTeilmod.Product = My.Resources.MOD_PersonalStrength
                    zeiterfTeilmod.LicenseType = My.Resources.MOD_AddOn
                    Dim j As Integer = i + 1
                    ' The line after the marker is a True/False switch; False leaves the Select
                    ' without adding the module, so a disabled add-on is absent from the list.
                    Dim zeiterfbool As Boolean = Boolean.Parse(licLstn(j))
                    j = j + 1
                    If zeiterfbool = False Then
                        Exit Select
                    End If
                    If licLstn(j) = "#PersonnelValidityAlways#" Then
                        j = j + 1
                        zeiterfTeilmod.UM4ValidityAlways = Boolean.Parse(licLstn(j))
                        j = j + 1
                    End If
                    If licLstn(j) = "#PersonnelValidityLimit#" Then
                        j = j + 1
                        zeiterfTeilmod.UM4ValidityLimit = Date.Parse(licLstn(j))
                        j = j + 1
                    End If
                    _licList.Add(zeiterfTeilmod)
                ' Same layout as the Personnel section: a switch line, then optional tag and value
                ' pairs with this section's own tag names.
                Case "=WebModule="
                    Dim entTeilmod As New LicModule
                    entTeilmod.Product = My.Resources.MOD_WebAccess
                    entTeilmod.LicenseType = My.Resources.MOD_AddOn
                    Dim j As Integer = i + 1
                    Dim web As Boolean = Boolean.Parse(licLstn(j))
                    j = j + 1
                    If web = False Then
                        Exit Select
                    End If
                    If licLstn(j) = "#WebModuleValidityAlways#" Then
                        j = j + 1
                        entTeilmod.UM4ValidityAlways = Boolean.Parse(licLstn(j))
                        j = j + 1
                    End If
                    If licLstn(j) = "#WebModuleValidityLimit#" Then
                        j = j + 1
                        entTeilmod.UM4ValidityLimit = Date.Parse(licLstn(j))
                        j = j + 1
                    End If
                    _licList.Add(entTeilmod)
                Case "=Reminder="
                    Dim entTeilmod As New LicModule
                    entTeilmod.Product = My.Resources.MOD_Reminder
                    entTeilmod.LicenseType = My.Resources.MOD_AddOn
                    Dim j As Integer = i + 1
                    Dim re As Boolean = Boolean.Parse(licLstn(j))
                    j = j + 1
                    If re = False Then
                        Exit Select
                    End If
                    If licLstn(j) = "#ReminderValidityAlways#" Then
                        j = j + 1
                        entTeilmod.UM4ValidityAlways = Boolean.Parse(licLstn(j))
                        j = j + 1
                    End If
                    If licLstn(j) = "#ReminderValidityLimit#" Then
                        j = j + 1
                        entTeilmod.UM4ValidityLimit = Date.Parse(licLstn(j))
                        j = j + 1
                    End If
                    _licList.Add(entTeilmod)
                Case "=Qualifications="
                    Dim entTeilmod As New LicModule
                    entTeilmod.Product = My.Resources.MOD_Qualifications
                    entTeilmod.LicenseType = My.Resources.MOD_AddOn
                    Dim j As Integer = i + 1
                    Dim re As Boolean = Boolean.Parse(licLstn(j))
                    j = j + 1
                    If re = False Then
                        Exit Select
                    End If
                    If licLstn(j) = "#QualificationsValidityAlways#" Then
                        j = j + 1
                        entTeilmod.UM4ValidityAlways = Boolean.Parse(licLstn(j))
                        j = j + 1
                    End If
                    If licLstn(j) = "#QualificationsValidityLimit#" Then
                        j = j + 1
                        entTeilmod.UM4ValidityLimit = Date.Parse(licLstn(j))
                        j = j + 1
                    End If
                    _licList.Add(entTeilmod)
                ' Shorter time registration layout: unlike the Zeiterfassung section, no lines are
                ' skipped and no default module is added.
                Case "=Zeiterf="
                    Dim zeiterfTeilmod As New LicModule
                    zeiterfTeilmod.Product = My.Resources.MOD_TimeRegistration
                    zeiterfTeilmod.LicenseType = My.Resources.MOD_AddOn
                    Dim j As Integer = i + 1
                    Dim zeiterfbool As Boolean = Boolean.Parse(licLstn(j))
                    j = j + 1
                    If zeiterfbool = False Then
                        Exit Select
                    End If
                    If licLstn(j) = "#ZeiterfValidityAlways#" Then
                        j = j + 1
                        zeiterfTeilmod.UM4ValidityAlways = Boolean.Parse(licLstn(j))
                        j = j + 1
                    End If
                    If licLstn(j) = "#ZeiterfValidityLimit#" Then
                        j = j + 1
                        zeiterfTeilmod.UM4ValidityLimit = Date.Parse(licLstn(j))
                        j = j + 1
                    End If
                    _licList.Add(zeiterfTeilmod)
            End Select
        Next

    End Sub

End Class

#Region "LicItems"

''' <summary>
''' One licensed product; field defaults describe a demo license with 25 active users, and each
''' parser section overwrites only the fields whose tags it finds.
''' </summary>
Public Class LicModule
    Private _product As String = "=UrlaubsManager4="
    Private _licenseType As String = "Demolizenz"
    Private _standalone As Boolean = False
    Private _activeUsers As Integer = 25
    Private _UM4ValidityAlways As Boolean = False
    Private _UM4ValidityLimit As Date = #2/28/2015#

    Public Property Product As String
        Get
            Return _product
        End Get
        Set(value As String)
            _product = value
        End Set
    End Property

    Public Property LicenseType As String
        Get
            Return _licenseType
        End Get
        Set(value As String)
            _licenseType = value
        End Set
    End Property

    Public Property Standalone As Boolean
        Get
            Return _standalone
        End Get
        Set(value As Boolean)
            _standalone = value
        End Set
    End Property

    Public Property ActiveUsers As Integer
        Get
            Return _activeUsers
        End Get
        Set(value As Integer)
            _activeUsers = value
        End Set
    End Property

    ''' <summary>
    ''' Derived from license type and active users rather than stored; e.g. 25 active users give
    ''' 2500 under Economy Edition and 250 under the other four named types, while any other type
    ''' gives 0.
    ''' </summary>
    Public ReadOnly Property PassiveUsers As Integer
        Get
            If _licenseType = "Demolizenz" Then
                Return _activeUsers * 10
            ElseIf _licenseType = "Economy Edition" Then
                Return _activeUsers * 100
            ElseIf _licenseType = "Basic Network Edition" Then
                Return _activeUsers * 10
            ElseIf _licenseType = "Business Network Edition" Then
                Return _activeUsers * 10
            ElseIf _licenseType = "Professional Network Edition" Then
                Return _activeUsers * 10
            Else
                Return 0
            End If
        End Get
    End Property

    Public Property UM4ValidityAlways As Boolean
        Get
            Return _UM4ValidityAlways
        End Get
        Set(value As Boolean)
            _UM4ValidityAlways = value
        End Set
    End Property

    Public Property UM4ValidityLimit As Date
        Get
            Return _UM4ValidityLimit
        End Get
        Set(value As Date)
            _UM4ValidityLimit = value
        End Set
    End Property

End Class

Public Class LicModuleList
    Inherits List(Of LicModule)

    ''' <summary>
    ''' Linear search returning the first module whose Product equals the argument, or Nothing when
    ''' none matches, so callers must check for Nothing; with duplicate products the later entries
    ''' are never returned.
    ''' </summary>
    Public Function GetLicense(ByVal product As String) As LicModule
        Dim licensedTemp As LicModule = Nothing
        For Each licEntry As LicModule In Me
            If licEntry.Product = product Then
                licensedTemp = licEntry
                Exit For
            End If
        Next
        Return licensedTemp
    End Function

End Class

#End Region

''' <summary>
''' Definition of a user-defined field tied to a calendar entry type through CalendarEntryTypeID;
''' marked Serializable so serializers that honour the attribute can handle instances.
''' </summary>
<Serializable>
Public Class CustomField
    Private _id As Integer = 0
    Private _calendarEntryTypeID As Integer = 0
    Private _name As String = String.Empty
    Private _description As String = String.Empty
    Private _isMandatory As Boolean = False
    Private _class As String = String.Empty
    Private _listOfValues As String = String.Empty
    Private _position As Integer = 0

    Public Property ID As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property

    Public Property CalendarEntryTypeID As Integer
        Get
            Return _calendarEntryTypeID
        End Get
        Set(ByVal value As Integer)
            _calendarEntryTypeID = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property

    Public Property IsMandatory As Boolean
        Get
            Return _isMandatory
        End Get
        Set(ByVal value As Boolean)
            _isMandatory = value
        End Set
    End Property

    Public Property UDFClass As String
        Get
            Return _class
        End Get
        Set(ByVal value As String)
            _class = value
        End Set
    End Property

    ''' <summary>
    ''' Maps the stored class code to localized display text; any other code, including the empty
    ''' default, gives an empty string.
    ''' </summary>
    Public ReadOnly Property ClassDisplayName As String
        Get
            Select Case _class
                Case "TEXT"
                    Return My.Resources.WORD_UDF_text
                Case "NUMERIC"
                    Return My.Resources.WORD_UDF_numeric
                Case "LISTVALUE"
                    Return My.Resources.WORD_UDF_list
                Case Else
                    Return String.Empty
            End Select
        End Get
    End Property

    Public Property ListOfValues As String
        Get
            Return _listOfValues
        End Get
        Set(ByVal value As String)
            _listOfValues = value
        End Set
    End Property

    Public Property Position As Integer
        Get
            Return _position
        End Get
        Set(ByVal value As Integer)
            _position = value
        End Set
    End Property
End Class

Public Class CustomFieldList
    Inherits List(Of CustomField)
End Class
