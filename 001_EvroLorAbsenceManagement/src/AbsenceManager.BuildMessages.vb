' Builds the notification messages the absence workflow sends about a calendar entry:
' cancellations, cancellation requests, deputy requests, deputy approvals and refusals, and
' information notices. Each builder creates a UserMessage and sets its sender, recipient, calendar
' entry and action-link flag. It then loads subject and body templates by key through
' GetTextTemplate and fills their placeholders one at a time with
' MailFunctions.SetTemplateParameter, each call working on the result of the previous one. Dates
' are formatted by the same rules everywhere: overtime entries show date and time, other entries
' show only the date, and the day-time name is added unless the entry covers the whole day. Most
' builders then append the block from GetEntryDetailsText. A separate shared helper produces the
' ActionMessageEX that records that a recipient was informed by mail.
Option Strict On
Option Explicit On
Option Infer Off

Imports EvroLor.DataManagement
Imports EvroLor.UserManagement
Imports EvroLor.Zeiterfassung
Imports EvroLor.Utils

Partial Public Class AbsenceManager


#Region "   Aufbau von Message-Objekten"
    ' Aufbau der Meldungen an Vertretungen
    Private Function BuildMessageForCancelation(sender As User, recipient As User, calEntry As CalendarEntry, showActionLinks As Boolean, altStatus As String) As UserMessage
        ' Neue Message
        Dim newMsg As New UserMessage
        ' FROM mit übergeben
        newMsg.FromUser = sender
        ' TO mit übergeben
        newMsg.ToUser = recipient
        ' Der CalEntry für Details
        newMsg.CalEntry = calEntry
        ' Sollen Action-Buttons angefügt werden?
        newMsg.ShowActionLinks = showActionLinks

        ' keine Stornierung beantragt, sondern abgeschlossen
        If altStatus = "CANCELAPPLICATION" Then
            ' Only the exact value "CANCELAPPLICATION" selects the templates for an accepted
            ' cancellation. Any other value takes the plain cancellation templates. So does
            ' Nothing, because VB string comparison treats Nothing as an empty string.
            newMsg.Subject = Me.GetTextTemplate("SUBJ_Stornierung_Angenommen")
            newMsg.Body = Me.GetTextTemplate("MSG_Stornierung_Angenommen")
        Else
            ' Subject aus Vorlage
            newMsg.Subject = Me.GetTextTemplate("SUBJ_CANCELED")
            ' Body aus Vorlage
            newMsg.Body = Me.GetTextTemplate("MSG_CANCELED")
        End If

        ' Subject
        newMsg.Subject = MailFunctions.SetTemplateParameter(newMsg.Subject, "entryType", calEntry.Type.AbsName)
        ' A calEntry.User of Nothing throws NullReferenceException when UserFullName is read.
        ' This holds for every builder here.
        newMsg.Subject = MailFunctions.SetTemplateParameter(newMsg.Subject, "applicant", calEntry.User.UserFullName)

        ' ----------------------------------------------- Body
        ' Art: Abwesenheit, Überstunden etc...
        newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "entryType", calEntry.Type.AbsName)

        ' wenn keine Überstunden, dann pm/ganzen Tag als erg. Info anfügen
        If Not calEntry.Type.CalClass.Contains("OVERTIME") Then

            ' For non-overtime entries only the short date is shown. A whole-day entry (ID
            ' "ALL_DAY") gets the bare dates. Any other day-time adds its display name after a
            ' space, so a half-day entry reads as the short date, a space, then EntryDayTime.Name.
            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToShortDateString())
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToShortDateString())
            Else
                ' The same day-time name is added to both start and end, because one entry carries
                ' a single EntryDayTime for its whole range.
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
            End If
        Else ' wenn Überstunden, dann Datum mit Uhrzeit ausgeben
            ' Overtime entries use DateTime.ToString in the current culture, so the time of day is
            ' printed along with the date. Overtime is detected by "OVERTIME" appearing anywhere
            ' in CalClass, not by exact match.
            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToString)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToString)
            Else
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToString & " " & calEntry.EntryDayTime.Name)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToString & " " & calEntry.EntryDayTime.Name)
            End If
        End If

        ' Antragsteller
        newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "applicant", calEntry.User.UserFullName)

        ' Approver
        ' wenn Admin, dann ersetzten sonst immer den fullname genommen von wem die Änderung initiiert wurde
        If (sender.ID > 0) Then
            ' A positive sender ID means a real user started the change, so that user's full name
            ' fills the approver placeholder.
            newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "approver", sender.UserFullName)
        Else
            ' An ID of zero or below is shown as the literal "Admin" instead of a name. A sender
            ' of Nothing fails at the ID check before either branch.
            newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "approver", "Admin")
        End If


        ' Two line breaks separate the filled template text from the entry details block appended
        ' next.
        newMsg.Body = newMsg.Body & "" & vbNewLine & vbNewLine
        ' Achtung: Diese Zeile nicht rausnehmen, da HTML-Formatierung dahinter liegt und sich alle folgenden parameter
        'auf den Kalendereintrag beziehen (daher hier rein, aber abgesetzt
        newMsg.Body = newMsg.Body & _
            Me.GetEntryDetailsText(calEntry)

        ' die Nachricht zurückgeben
        Return newMsg
    End Function

    ''' <summary>
    ''' Builds the message for a request to cancel an entry. It uses the same date rules and details
    ''' block as the cancellation message but fills no approver placeholder.
    ''' </summary>
    Private Function BuildMessageForCancelApplication(sender As User, recipient As User, _
                                                      calEntry As CalendarEntry, showActionLinks As Boolean) As UserMessage
        Dim newMsg As New UserMessage
        newMsg.FromUser = sender
        newMsg.ToUser = recipient
        newMsg.CalEntry = calEntry
        ' Sollen Action-Buttons angefügt werden?
        newMsg.ShowActionLinks = showActionLinks
        ' Unlike the cancellation builder, this one has a single fixed template pair and does not
        ' depend on a status argument.
        newMsg.Subject = GetTextTemplate("SUBJ_CANCELAPPLICATION")
        ' Subject
        newMsg.Subject = MailFunctions.SetTemplateParameter(newMsg.Subject, "entryType", calEntry.Type.AbsName)
        ' The subject carries both the entry type and the applicant's full name, so the recipient
        ' can identify the request without opening the body.
        newMsg.Subject = MailFunctions.SetTemplateParameter(newMsg.Subject, "applicant", calEntry.User.UserFullName)
        ' Body
        newMsg.Body = GetTextTemplate("MSG_CANCELAPPLICATION")
        ' The body placeholders are filled in this order: entry type, then the date range, then
        ' the applicant.
        newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "entryType", calEntry.Type.AbsName)


        ' Zeitraum des Antrags
        ' ausgeben von Datum

        ' wenn keine Überstunden, dann pm/ganzen Tag als erg. Info anfügen
        If Not calEntry.Type.CalClass.Contains("OVERTIME") Then

            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToShortDateString())
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToShortDateString())
            Else
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
            End If
        Else ' wenn Überstunden, dann Datum mit Uhrzeit ausgeben
            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToString)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToString)
            Else
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToString & " " & calEntry.EntryDayTime.Name)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToString & " " & calEntry.EntryDayTime.Name)
            End If
        End If

        ' Antragsteller
        newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "applicant", calEntry.User.UserFullName)


        ' The details block is appended after the placeholders are filled. Any placeholder-like
        ' text inside the block is therefore never substituted.
        newMsg.Body = newMsg.Body & "" & vbNewLine & vbNewLine
        ' Achtung: Diese Zeile nicht rausnehmen, da HTML-Formatierung dahinter liegt und sich alle folgenden parameter
        'auf den Kalendereintrag beziehen (daher hier rein, aber abgesetzt
        newMsg.Body = newMsg.Body & _
            Me.GetEntryDetailsText(calEntry)

        ' die Nachricht zurückgeben
        Return newMsg
    End Function

    ''' <summary>
    ''' Builds the deputy-facing cancellation request. It matches the cancel-application builder
    ''' except for its template keys and the extra newline placeholder.
    ''' </summary>
    Private Function BuildMessageForDeputyCancelApplication(ByVal sender As User, ByVal recipient As User,
                                                      ByVal calEntry As CalendarEntry, ByVal showActionLinks As Boolean) As UserMessage
        Dim newMsg As New UserMessage
        newMsg.FromUser = sender
        newMsg.ToUser = recipient
        newMsg.CalEntry = calEntry
        ' Sollen Action-Buttons angefügt werden?
        newMsg.ShowActionLinks = showActionLinks
        ' The subject and body templates are looked up under different keys from the plain cancel
        ' application, so their wording can differ while the same placeholders are filled.
        newMsg.Subject = GetTextTemplate("SUBJ_DEPUTYCANCELATONREQUEST")
        ' Subject
        newMsg.Subject = MailFunctions.SetTemplateParameter(newMsg.Subject, "entryType", calEntry.Type.AbsName)
        newMsg.Subject = MailFunctions.SetTemplateParameter(newMsg.Subject, "applicant", calEntry.User.UserFullName)
        ' Body
        newMsg.Body = GetTextTemplate("MSG_DEPUTYCANCELATONREQUEST")
        newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "entryType", calEntry.Type.AbsName)


        ' Zeitraum des Antrags
        ' ausgeben von Datum

        ' wenn keine Überstunden, dann pm/ganzen Tag als erg. Info anfügen
        If Not calEntry.Type.CalClass.Contains("OVERTIME") Then

            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToShortDateString())
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToShortDateString())
            Else
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
            End If
        Else ' wenn Überstunden, dann Datum mit Uhrzeit ausgeben
            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToString)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToString)
            Else
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToString & " " & calEntry.EntryDayTime.Name)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToString & " " & calEntry.EntryDayTime.Name)
            End If
        End If

        ' Antragsteller
        newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "applicant", calEntry.User.UserFullName)
        ' Lets the stored template mark line breaks with a "newline" placeholder, which is
        ' replaced by the platform's Environment.NewLine.
        newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "newline", Environment.NewLine)

        ' Two line breaks go between the template text and the details block, as in the other
        ' builders that append details.
        newMsg.Body = newMsg.Body & "" & vbNewLine & vbNewLine
        ' Achtung: Diese Zeile nicht rausnehmen, da HTML-Formatierung dahinter liegt und sich alle folgenden parameter
        'auf den Kalendereintrag beziehen (daher hier rein, aber abgesetzt
        newMsg.Body = newMsg.Body &
            Me.GetEntryDetailsText(calEntry)

        ' die Nachricht zurückgeben
        Return newMsg
    End Function


    ''' <summary>
    ''' Builds the notice that the deputy accepted. Its subject fills only the entry type, and its
    ''' body names the deputy from calEntry.Deputy instead of the applicant. A calEntry.Deputy of
    ''' Nothing therefore throws NullReferenceException when the deputy name is read.
    ''' </summary>
    Private Function BuildMessageForDeputyApproval(ByVal sender As User, ByVal recipient As User,
                                                   ByVal calEntry As CalendarEntry, ByVal showActionLinks As Boolean) As UserMessage

        Dim newMsg As New UserMessage
        newMsg.FromUser = sender
        newMsg.ToUser = recipient
        newMsg.CalEntry = calEntry
        newMsg.ShowActionLinks = showActionLinks
        ' The action-link flag is passed through unchanged from the caller, so the caller decides
        ' whether buttons appear in the approval notice.
        newMsg.Subject = GetTextTemplate("SUBJ_DEPUTYAPPROVED")
        ' Subject
        newMsg.Subject = MailFunctions.SetTemplateParameter(newMsg.Subject, "entryType", calEntry.Type.AbsName)
        ' Body
        newMsg.Body = GetTextTemplate("MSG_DEPUTYAPPROVED")
        ' The body's date range follows the same overtime and whole-day rules as every other
        ' builder in this region.
        newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "entryType", calEntry.Type.AbsName)


        ' Zeitraum des Antrags
        ' ausgeben von Datum

        ' wenn keine Überstunden, dann pm/ganzen Tag als erg. Info anfügen
        If Not calEntry.Type.CalClass.Contains("OVERTIME") Then

            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToShortDateString())
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToShortDateString())
            Else
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
            End If
        Else ' wenn Überstunden, dann Datum mit Uhrzeit ausgeben
            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToString)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToString)
            Else
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToString & " " & calEntry.EntryDayTime.Name)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToString & " " & calEntry.EntryDayTime.Name)
            End If
        End If

        ' Deputy
        newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "deputy", calEntry.Deputy.UserFullName)


        ' The deputy's name has already been filled at this point. The details block below is
        ' appended unchanged, with no placeholders substituted inside it.
        newMsg.Body = newMsg.Body & "" & vbNewLine & vbNewLine
        newMsg.Body = newMsg.Body & _
            Me.GetEntryDetailsText(calEntry)

        ' die Nachricht zurückgeben
        Return newMsg
    End Function

    ''' <summary>
    ''' Builds the notice that the deputy refused. It is built like the approval notice, with only
    ''' the template keys differing, and it also requires calEntry.Deputy to be set.
    ''' </summary>
    Private Function BuildMessageForDeputyDisapproval(ByVal sender As User, ByVal recipient As  _
                                     User, ByVal calEntry As CalendarEntry, ByVal showActionLinks As Boolean) As UserMessage
        Dim newMsg As New UserMessage
        newMsg.FromUser = sender
        newMsg.ToUser = recipient
        newMsg.CalEntry = calEntry
        newMsg.ShowActionLinks = showActionLinks
        ' The subject again fills only the entry type and not the applicant, matching the approval
        ' notice.
        newMsg.Subject = GetTextTemplate("SUBJ_DEPUTYDISAPPROVED")
        ' Subject
        newMsg.Subject = MailFunctions.SetTemplateParameter(newMsg.Subject, "entryType", calEntry.Type.AbsName)
        ' Body
        newMsg.Body = GetTextTemplate("MSG_DEPUTYDISAPPROVED")
        newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "entryType", calEntry.Type.AbsName)

        ' Zeitraum des Antrags
        ' ausgeben von Datum

        ' wenn keine Überstunden, dann pm/ganzen Tag als erg. Info anfügen
        If Not calEntry.Type.CalClass.Contains("OVERTIME") Then

            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToShortDateString())
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToShortDateString())
            Else
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
            End If
        Else ' wenn Überstunden, dann Datum mit Uhrzeit ausgeben
            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToString)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToString)
            Else
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToString & " " & calEntry.EntryDayTime.Name)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToString & " " & calEntry.EntryDayTime.Name)
            End If
        End If

        ' Deputy
        newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "deputy", calEntry.Deputy.UserFullName)

        ' The refusal notice also ends with the full entry details after two line breaks.
        newMsg.Body = newMsg.Body & "" & vbNewLine & vbNewLine
        newMsg.Body = newMsg.Body & _
            Me.GetEntryDetailsText(calEntry)

        ' die Nachricht zurückgeben
        Return newMsg
    End Function

    ''' <summary>
    ''' Builds the request asking a user to act as deputy. Its subject carries a gendered salutation
    ''' and the applicant's name, and it appends no entry details.
    ''' </summary>
    Private Function BuildMessageForDeputyRequest(sender As User, recipient As User, _
                                                  calEntry As CalendarEntry, showActionLinks As Boolean) As UserMessage
        Dim newMsg As New UserMessage
        newMsg.FromUser = sender
        newMsg.ToUser = recipient
        newMsg.CalEntry = calEntry
        ' Sollen Action-Buttons angefügt werden?
        newMsg.ShowActionLinks = showActionLinks
        ' The subject template must contain a "geschlecht" placeholder for the salutation chosen
        ' below.
        newMsg.Subject = GetTextTemplate("SUBJ_DEPUTYREQUEST")
        Dim salutation As String
        ' The salutation is picked from the applicant's Gender. Male gives "Herrn", Female gives
        ' "Frau", and any other value gives "Frau/Herrn".
        If calEntry.User.Gender = EvroLor.UserManagement.Gender.Male Then
            salutation = "Herrn"
        Else
            If calEntry.User.Gender = EvroLor.UserManagement.Gender.Female Then
                salutation = "Frau"
            Else
                salutation = "Frau/Herrn"
            End If
        End If
        ' These salutations are hard-coded German strings, unlike the resource labels used by the
        ' info builders further down.
        newMsg.Subject = MailFunctions.SetTemplateParameter(newMsg.Subject, "geschlecht", salutation)
        newMsg.Subject = MailFunctions.SetTemplateParameter(newMsg.Subject, "applicant", calEntry.User.UserFullName)
        ' Body
        newMsg.Body = GetTextTemplate("MSG_DEPUTYREQUEST")
        ' The body fills the entry type even though this subject does not.
        newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "entryType", calEntry.Type.AbsName)


        ' Zeitraum des Antrags
        ' ausgeben von Datum

        ' wenn keine Überstunden, dann pm/ganzen Tag als erg. Info anfügen
        If Not calEntry.Type.CalClass.Contains("OVERTIME") Then

            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToShortDateString())
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToShortDateString())
            Else
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
            End If
        Else ' wenn Überstunden, dann Datum mit Uhrzeit ausgeben
            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToString)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToString)
            Else
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToString & " " & calEntry.EntryDayTime.Name)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToString & " " & calEntry.EntryDayTime.Name)
            End If
        End If

        ' Antragsteller
        newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "applicant", calEntry.User.UserFullName)


        ' nicht den Kalendereintrag anfügen, da hier nur einfache Weiterleitung des Antrags

        ' die Nachricht zurückgeben
        Return newMsg
    End Function

    ''' <summary>
    ''' Builds an information-only notice that a deputy arrangement was cancelled. It takes no
    ''' action-link argument and always clears the flag.
    ''' </summary>
    Private Function BuildMessageForDeputyCanceled(sender As User, recipient As User, _
                                                   calEntry As CalendarEntry) As UserMessage
        Dim newMsg As New UserMessage
        newMsg.FromUser = sender
        newMsg.ToUser = recipient
        newMsg.CalEntry = calEntry
        ' keine Action-Buttons, nur Info
        newMsg.ShowActionLinks = False
        ' The subject fills only the applicant's name. The body fills the date range and a
        ' salutation combined with the name, but no entry type.
        newMsg.Subject = GetTextTemplate("SUBJ_DEPUTYCANCELINFO")
        ' Subject
        newMsg.Subject = MailFunctions.SetTemplateParameter(newMsg.Subject, "applicant", calEntry.User.UserFullName)
        ' Body
        newMsg.Body = GetTextTemplate("MSG_DEPUTYCANCELINFO")

        ' wenn keine Überstunden, dann pm/ganzen Tag als erg. Info anfügen
        If Not calEntry.Type.CalClass.Contains("OVERTIME") Then

            ' The date formatting here still uses the entry's type and day-time, even though the
            ' entry type itself is not written into this message.
            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToShortDateString())
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToShortDateString())
            Else
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
            End If
        Else ' wenn Überstunden, dann Datum mit Uhrzeit ausgeben
            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToString)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToString)
            Else
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToString & " " & calEntry.EntryDayTime.Name)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToString & " " & calEntry.EntryDayTime.Name)
            End If
        End If

        ' Anrede und Antragsteller
        Dim salutation As String
        ' Female is checked first here, then Male, and anything else falls back to the combined
        ' label. The labels come from the project resources, so their text can be localised
        ' without changing code.
        If calEntry.User.Gender = EvroLor.UserManagement.Gender.Female Then
            salutation = My.Resources.LBL_FRAU
        Else
            If calEntry.User.Gender = EvroLor.UserManagement.Gender.Male Then
                salutation = My.Resources.LBL_HERR
            Else
                salutation = My.Resources.LBL_HERR_FRAU
            End If
        End If
        ' The label and full name are joined with a single space. The result is the resource label
        ' followed by the user's full name, and it fills the "applicant" placeholder.
        salutation = salutation & " " & calEntry.User.UserFullName
        newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "applicant", salutation)

        ' die Nachricht zurückgeben
        Return newMsg
    End Function

    ''' <summary>
    ''' Builds the general information notice for a deputy. It is like the cancel-info notice, but
    ''' it also fills the entry type in both subject and body.
    ''' </summary>
    Private Function BuildMessageForDeputyInfo(sender As User, recipient As User, _
                                               calEntry As CalendarEntry) As UserMessage
        Dim newMsg As New UserMessage
        newMsg.FromUser = sender
        newMsg.ToUser = recipient
        newMsg.CalEntry = calEntry
        ' keine Action-Buttons, nur Info
        newMsg.ShowActionLinks = False
        ' No action links are shown, and no entry details are appended.
        newMsg.Subject = GetTextTemplate("SUBJ_DEPUTYINFO")
        ' Subject
        newMsg.Subject = MailFunctions.SetTemplateParameter(newMsg.Subject, "entryType", calEntry.Type.AbsName)
        newMsg.Subject = MailFunctions.SetTemplateParameter(newMsg.Subject, "applicant", calEntry.User.UserFullName)
        ' Body
        newMsg.Body = GetTextTemplate("MSG_DEPUTYINFO")
        ' The entry type is filled into the body before the dates, and the salutation comes last.
        newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "entryType", calEntry.Type.AbsName)

        ' wenn keine Überstunden, dann pm/ganzen Tag als erg. Info anfügen
        If Not calEntry.Type.CalClass.Contains("OVERTIME") Then

            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToShortDateString())
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToShortDateString())
            Else
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToShortDateString() & " " & calEntry.EntryDayTime.Name)
            End If
        Else ' wenn Überstunden, dann Datum mit Uhrzeit ausgeben
            If calEntry.EntryDayTime.ID = "ALL_DAY" Then
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToString)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToString)
            Else
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "startDate", calEntry.EntryStart.ToString & " " & calEntry.EntryDayTime.Name)
                newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "endDate", calEntry.EntryEnd.ToString & " " & calEntry.EntryDayTime.Name)
            End If
        End If

        ' Anrede und Antragsteller
        Dim salutation As String
        ' This uses the same resource-based salutation rule as the cancel-info notice: Female,
        ' then Male, then the combined label.
        If calEntry.User.Gender = EvroLor.UserManagement.Gender.Female Then
            salutation = My.Resources.LBL_FRAU
        Else
            If calEntry.User.Gender = EvroLor.UserManagement.Gender.Male Then
                salutation = My.Resources.LBL_HERR
            Else
                salutation = My.Resources.LBL_HERR_FRAU
            End If
        End If
        ' The applicant placeholder receives the salutation and full name together, so the
        ' template should not add its own salutation.
        salutation = salutation & " " & calEntry.User.UserFullName
        newMsg.Body = MailFunctions.SetTemplateParameter(newMsg.Body, "applicant", salutation)

        ' die Nachricht zurückgeben
        Return newMsg
    End Function
#End Region ' Messagebuilder

    ''' <summary>
    ''' Get templates for the notification messages.
    ''' </summary>
    ''' <param name="templateID">the id of the message</param>
    ''' <param name="lang">"" == used language</param>
    Public Function GetTextTemplate(templateID As String, Optional ByVal lang As String = "") As String
        ' return value
        Dim textTemplate As String = String.Empty
        ' Holds the SQL text chosen for the active database engine.
        Dim commandText As String = String.Empty

        ' wenn keine sprache übergeben, dann die aktuell eingestellte nutzen
        If lang = String.Empty Then
            ' An empty language argument falls back to the manager's current language. Nothing
            ' also falls back, because VB compares Nothing equal to String.Empty.
            lang = Me._language
        End If

        ' SQL-Query absetzen
        Select Case _connection.Engine
            ' Only MSSQL is supported. Access, and any other engine, throws
            ' NotImplementedException before any query runs.
            Case DbEngine.Access
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                ' The resource string is a format with the language as {0} and the template ID as
                ' {1}. Nothing is turned into an empty string, and each single quote is doubled so
                ' the values stay inside SQL string literals; for example, "it's" becomes "it''s".
                commandText = String.Format(My.Resources.MSSQL_GetTextTemplate, _
                                If(lang, String.Empty).Replace("'", "''"), If(templateID, String.Empty).Replace("'", "''"))
            Case Else
                Throw New NotImplementedException
        End Select

        ' make cmd call
        Dim reader As System.Data.DataTableReader = _
            _connection.ThreadSafeQueryCommand(commandText, True).CreateDataReader

        ' text auslesen
        While reader.Read
            ' Every returned row overwrites the result, so with several matches the last row read
            ' wins. With no rows the method returns String.Empty, and every placeholder fill
            ' downstream then works on an empty template.
            textTemplate = SafeReaders.GetValueAsString(reader, "textTemplate")
        End While

        ' Gesuchten Template-String zurückgeben
        Return textTemplate
    End Function

    ''' <summary>
    ''' Creates the record that a recipient was informed by mail. The action type is Approved and
    ''' the don't-ask type is InformApplicantByMail. isExtendedMsg defaults to False.
    ''' </summary>
    Private Shared Function BuildMailActionMessage(recipient As User, Optional isExtendedMsg As Boolean = False) As ActionMessageEX
        Dim fullInfoMsg As New ActionMessageEX
        fullInfoMsg.AssociatedUser = recipient
        fullInfoMsg.ShortText = My.Resources.MSG_HasBeenInformed
        ' The long text is the recipient's full name, a space, the informed text and a period. The
        ' short text is the informed text alone, without the name.
        fullInfoMsg.LongText = recipient.UserFullName & " " & My.Resources.MSG_HasBeenInformed & "."
        fullInfoMsg.ActionType = AType.Approved
        fullInfoMsg.dontAskTyp = ActionMessageTyp.InformApplicantByMail
        fullInfoMsg.IsExtendedMsg = isExtendedMsg
        Return fullInfoMsg
    End Function

End Class
