' Runs the startup database maintenance for the absence manager. It checks the SQL Server version,
' reads the stored schema version, refreshes the SUITE_VERSION_MIN global parameter, and then
' applies every pending numbered schema step in ascending order before it records the new version.
' The same partial class also has existence checks for views and stored procedures, and it picks
' the connection class that matches the chosen database engine. All of these work through the
' shared _connection field, which SetDatabaseConnection assigns, so that field has to be set
' before AllwaysUpdate or either existence check runs.
Imports EvroLor.DataManagement
Imports System.Data.SqlClient
Imports System.Data
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo


Imports EvroLor.Utils.Data.BL
Imports EvroLor.Utils.Data
Imports EvroLor.Utils.Data.DBUpdate
Imports EvroLor.Utils

Partial Public Class AbsenceManager

#Region "Private members"

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Brings the database schema up to updateDbVersion. If the schema is already at or above that
    ''' version, only the SQL Server check, the version read and the SUITE_VERSION_MIN refresh
    ''' happen. Otherwise the first-install work runs if the database counts as new, then each
    ''' numbered step runs, then the version is stored, and finally the calculation migration runs
    ''' if it is still pending. dbUpdate is passed through to CheckDBVersion without change.
    ''' </summary>
    Private Sub AllwaysUpdate(ByVal dbUpdate As Boolean)
        ' Sets the target version, which must equal the last step in the chain below. Suppose a
        ' step Update2172 is added but this stays 2171. A database already at 2171 then fails the
        ' check currentDbVersion < updateDbVersion, so the whole block is skipped and the new step
        ' never runs.
        Dim updateDbVersion As Integer = 2171
        ' While this stays "0", every path through the SUITE_VERSION_MIN check below ends up
        ' writing "0".
        Dim suiteVersionMin As String = "0"
        ' A failed server-version check only raises IsNeedShutdownApplication. The method does not
        ' return here, so the rest of the update still runs against that server.
        If CheckSQLServerVersion() = False Then
            IsNeedShutdownApplication = True
        End If
        ' The value 1 is how the code below marks a database that needs the first-install path,
        ' including FirstDbUpdate and the column additions.
        Dim currentDbVersion As Integer = CheckDBVersion(dbUpdate)
        ' Guards against a version record that outlived the schema. For example, if the stored
        ' version is 2000 but TimeTable no longer exists, the version is reset to 1, and
        ' FirstDbUpdate plus every numbered step run again.
        If currentDbVersion <> 1 Then
            ' check if dbversion table was not deleted
            If DatabaseTableExists("TimeTable") = False Then
                currentDbVersion = 1
            End If
        End If

        ' Setting the Suite Version to 0 if SUITE_VERSION_MIN does not exixt
        Dim versionMinValue As String = GlobalParameterManager.GetGlobalParameter("SUITE_VERSION_MIN").value

        ' A missing, blank or "0" stored value is always replaced with the value defined in code.
        If (String.IsNullOrWhiteSpace(versionMinValue) OrElse versionMinValue = "0") Then
            Call SetGlobalParameter("SUITE_VERSION_MIN", suiteVersionMin)
        Else
            ' When the code's value is "0", it is written even if the stored value is non-zero. In
            ' that case the stored minimum is reset rather than compared.
            If (suiteVersionMin = "0") Then
                Call SetGlobalParameter("SUITE_VERSION_MIN", suiteVersionMin)
            Else
                ' Here the stored value is written only when VersionUtil2.IsVersionLarger returns
                ' True for the code's value against the stored one. When it returns False, the
                ' stored value is kept.
                If (VersionUtil2.IsVersionLarger(suiteVersionMin, versionMinValue) = True) Then
                    Call SetGlobalParameter("SUITE_VERSION_MIN", suiteVersionMin)
                End If
            End If
        End If

        ' Logs the version after any TimeTable reset, so a reset database appears in the log as
        ' version 1.
        AppLogManager.Info(String.Format("DbVersion check... CurrentDbVersion: {0}", currentDbVersion))
        ' Everything below, including the calculation-method migration check, is gated on this
        ' comparison. A database already at updateDbVersion skips all of it on every start.
        If currentDbVersion < updateDbVersion Then
            AppLogManager.Info(String.Format("DbUpdate start... CurrentDbVersion: {0} UpdateDbVersion: {1}", currentDbVersion, updateDbVersion))
            ' The first-install path runs in a fixed order. FirstDbUpdate comes first, then the
            ' database update, then the day-multiplier conversion, then the all-day rewrite of
            ' entries.
            If currentDbVersion = 1 Then
                FirstDbUpdate()
                UpdateZeitErfassungDatabase()
                ConvertDayMultiplier5ToZero5()
                ' Both ID lists are read before UpdateEntriesAllday changes anything. That way the
                ' update works from the entry state that existed before it ran, and the second
                ' query does not see rows the update has already changed.
                Dim allEntriesWithCorrection11 As List(Of ULong) = EntriesDB.GetAllEntriesWithCorrection11(_connection.ConnectionString)
                Dim allEntriesWithHalfDays As List(Of ULong) = EntriesDB.GetAllEntriesWithHalfDays(_connection.ConnectionString)
                EntriesDB.UpdateEntriesAllday(allEntriesWithCorrection11, allEntriesWithHalfDays, _connection.ConnectionString)


                ' Each column is added only if it is missing, so running this path again on a
                ' database that already has the columns does not fail on a duplicate-column error.
                ' Because the columns are NOT NULL DEFAULT (0), SQL Server fills every existing
                ' CalendarEntry row with 0.
                If (DatabaseTableExists("CalendarEntry") = True) Then
                    If (DatabaseColumnExists("CalendarEntry", "StartNachmittag") = False) Then
                        Dim insertQuery = "ALTER TABLE [dbo].[CalendarEntry] ADD [StartNachmittag] int NOT NULL DEFAULT (0)"
                        Call _connection.ThreadSafeQueryCommand(insertQuery, True)
                    End If
                    If (DatabaseColumnExists("CalendarEntry", "EndVormittag") = False) Then
                        Dim insertQuery = "ALTER TABLE [dbo].[CalendarEntry] ADD [EndVormittag] int NOT NULL DEFAULT (0)"
                        Call _connection.ThreadSafeQueryCommand(insertQuery, True)
                    End If
                End If
            End If

            ' Starts as True, and each step below can only clear it, never set it back. So one
            ' failing step keeps the new version from being stored, even if every later step
            ' succeeds.
            Dim successfulUpdate As Boolean = True

            ' Runs before Update1600 whenever that step is due. Its outcome is not folded into
            ' successfulUpdate, so a failure here does not stop the version from being stored.
            If currentDbVersion < 1600 Then Call Version1()

            ' Every step follows the same pattern. Step N runs only when the stored version is
            ' below N, so a database stored at N is assumed to have step N already. For example, a
            ' database at 1650 skips Update1650 and starts with Update1651. A step that returns
            ' False is still followed by all later steps. The If expression only turns
            ' successfulUpdate to False.
            If currentDbVersion < 1600 Then successfulUpdate = If(Version1300.Update1600() = False, False, successfulUpdate)
            If currentDbVersion < 1601 Then successfulUpdate = If(Version1300.Update1601() = False, False, successfulUpdate)

            If currentDbVersion < 1602 Then successfulUpdate = If(Version1300.Update1602() = False, False, successfulUpdate)
            If currentDbVersion < 1603 Then successfulUpdate = If(Version1300.Update1603() = False, False, successfulUpdate)
            If currentDbVersion < 1604 Then successfulUpdate = If(Version1300.Update1604() = False, False, successfulUpdate)
            If currentDbVersion < 1605 Then successfulUpdate = If(Version1300.Update1605() = False, False, successfulUpdate)
            If currentDbVersion < 1606 Then successfulUpdate = If(Version1300.Update1606() = False, False, successfulUpdate)
            If currentDbVersion < 1607 Then successfulUpdate = If(Version1300.Update1607() = False, False, successfulUpdate)
            If currentDbVersion < 1608 Then successfulUpdate = If(Version1300.Update1608() = False, False, successfulUpdate)
            If currentDbVersion < 1609 Then successfulUpdate = If(Version1300.Update1609() = False, False, successfulUpdate)
            If currentDbVersion < 1610 Then successfulUpdate = If(Version1300.Update1610() = False, False, successfulUpdate)
            If currentDbVersion < 1611 Then successfulUpdate = If(Version1300.Update1611() = False, False, successfulUpdate)
            If currentDbVersion < 1612 Then successfulUpdate = If(Version1300.Update1612() = False, False, successfulUpdate)
            If currentDbVersion < 1613 Then successfulUpdate = If(Version1300.Update1613() = False, False, successfulUpdate)
            If currentDbVersion < 1614 Then successfulUpdate = If(Version1300.Update1614() = False, False, successfulUpdate)
            If currentDbVersion < 1615 Then successfulUpdate = If(Version1300.Update1615() = False, False, successfulUpdate)
            If currentDbVersion < 1616 Then successfulUpdate = If(Version1300.Update1616() = False, False, successfulUpdate)
            If currentDbVersion < 1617 Then successfulUpdate = If(Version1300.Update1617() = False, False, successfulUpdate)
            If currentDbVersion < 1618 Then successfulUpdate = If(Version1300.Update1618() = False, False, successfulUpdate)
            If currentDbVersion < 1619 Then successfulUpdate = If(Version1300.Update1619() = False, False, successfulUpdate)
            If currentDbVersion < 1620 Then successfulUpdate = If(Version1300.Update1620() = False, False, successfulUpdate)
            If currentDbVersion < 1621 Then successfulUpdate = If(Version1300.Update1621() = False, False, successfulUpdate)
            If currentDbVersion < 1622 Then successfulUpdate = If(Version1300.Update1622() = False, False, successfulUpdate)
            If currentDbVersion < 1623 Then successfulUpdate = If(Version1300.Update1623() = False, False, successfulUpdate)
            If currentDbVersion < 1624 Then successfulUpdate = If(Version1300.Update1624() = False, False, successfulUpdate)
            If currentDbVersion < 1625 Then successfulUpdate = If(Version1300.Update1625() = False, False, successfulUpdate)
            If currentDbVersion < 1626 Then successfulUpdate = If(Version1300.Update1626() = False, False, successfulUpdate)
            If currentDbVersion < 1627 Then successfulUpdate = If(Version1300.Update1627() = False, False, successfulUpdate)
            If currentDbVersion < 1628 Then successfulUpdate = If(Version1300.Update1628() = False, False, successfulUpdate)
            If currentDbVersion < 1629 Then successfulUpdate = If(Version1300.Update1629() = False, False, successfulUpdate)
            If currentDbVersion < 1630 Then successfulUpdate = If(Version1300.Update1630() = False, False, successfulUpdate)
            If currentDbVersion < 1631 Then successfulUpdate = If(Version1300.Update1631() = False, False, successfulUpdate)
            If currentDbVersion < 1632 Then successfulUpdate = If(Version1300.Update1632() = False, False, successfulUpdate)
            If currentDbVersion < 1633 Then successfulUpdate = If(Version1300.Update1633() = False, False, successfulUpdate)
            If currentDbVersion < 1634 Then successfulUpdate = If(Version1300.Update1634() = False, False, successfulUpdate)
            If currentDbVersion < 1635 Then successfulUpdate = If(Version1300.Update1635() = False, False, successfulUpdate)
            If currentDbVersion < 1636 Then successfulUpdate = If(Version1300.Update1636() = False, False, successfulUpdate)
            If currentDbVersion < 1637 Then successfulUpdate = If(Version1300.Update1637() = False, False, successfulUpdate)
            If currentDbVersion < 1638 Then successfulUpdate = If(Version1300.Update1638() = False, False, successfulUpdate)
            If currentDbVersion < 1639 Then successfulUpdate = If(Version1300.Update1639() = False, False, successfulUpdate)
            If currentDbVersion < 1640 Then successfulUpdate = If(Version1300.Update1640() = False, False, successfulUpdate)
            If currentDbVersion < 1641 Then successfulUpdate = If(Version1300.Update1641() = False, False, successfulUpdate)
            If currentDbVersion < 1642 Then successfulUpdate = If(Version1300.Update1642() = False, False, successfulUpdate)
            If currentDbVersion < 1643 Then successfulUpdate = If(Version1300.Update1643() = False, False, successfulUpdate)
            If currentDbVersion < 1644 Then successfulUpdate = If(Version1300.Update1644() = False, False, successfulUpdate)
            If currentDbVersion < 1645 Then successfulUpdate = If(Version1300.Update1645() = False, False, successfulUpdate)
            If currentDbVersion < 1646 Then successfulUpdate = If(Version1300.Update1646() = False, False, successfulUpdate)
            If currentDbVersion < 1647 Then successfulUpdate = If(Version1300.Update1647() = False, False, successfulUpdate)
            If currentDbVersion < 1648 Then successfulUpdate = If(Version1300.Update1648() = False, False, successfulUpdate)
            If currentDbVersion < 1649 Then successfulUpdate = If(Version1300.Update1649() = False, False, successfulUpdate)
            If currentDbVersion < 1650 Then successfulUpdate = If(Version1300.Update1650() = False, False, successfulUpdate)
            If currentDbVersion < 1651 Then successfulUpdate = If(Version1300.Update1651() = False, False, successfulUpdate)
            If currentDbVersion < 1652 Then successfulUpdate = If(Version1300.Update1652() = False, False, successfulUpdate)
            If currentDbVersion < 1653 Then successfulUpdate = If(Version1300.Update1653() = False, False, successfulUpdate)
            If currentDbVersion < 1654 Then successfulUpdate = If(Version1300.Update1654() = False, False, successfulUpdate)
            If currentDbVersion < 1655 Then successfulUpdate = If(Version1300.Update1655() = False, False, successfulUpdate)
            If currentDbVersion < 1656 Then successfulUpdate = If(Version1300.Update1656() = False, False, successfulUpdate)
            If currentDbVersion < 1657 Then successfulUpdate = If(Version1300.Update1657() = False, False, successfulUpdate)
            If currentDbVersion < 1658 Then successfulUpdate = If(Version1300.Update1658() = False, False, successfulUpdate)
            If currentDbVersion < 1659 Then successfulUpdate = If(Version1300.Update1659() = False, False, successfulUpdate)
            If currentDbVersion < 1660 Then successfulUpdate = If(Version1300.Update1660() = False, False, successfulUpdate)
            If currentDbVersion < 1661 Then successfulUpdate = If(Version1300.Update1661() = False, False, successfulUpdate)
            If currentDbVersion < 1662 Then successfulUpdate = If(Version1300.Update1662() = False, False, successfulUpdate)
            If currentDbVersion < 1663 Then successfulUpdate = If(Version1300.Update1663() = False, False, successfulUpdate)
            If currentDbVersion < 1664 Then successfulUpdate = If(Version1300.Update1664() = False, False, successfulUpdate)
            If currentDbVersion < 1665 Then successfulUpdate = If(Version1300.Update1665() = False, False, successfulUpdate)
            If currentDbVersion < 1666 Then successfulUpdate = If(Version1300.Update1666() = False, False, successfulUpdate)
            If currentDbVersion < 1667 Then successfulUpdate = If(Version1300.Update1667() = False, False, successfulUpdate)
            If currentDbVersion < 1668 Then successfulUpdate = If(Version1300.Update1668() = False, False, successfulUpdate)
            If currentDbVersion < 1669 Then successfulUpdate = If(Version1300.Update1669() = False, False, successfulUpdate)
            If currentDbVersion < 1670 Then successfulUpdate = If(Version1300.Update1670() = False, False, successfulUpdate)
            If currentDbVersion < 1671 Then successfulUpdate = If(Version1300.Update1671() = False, False, successfulUpdate)
            If currentDbVersion < 1672 Then successfulUpdate = If(Version1300.Update1672() = False, False, successfulUpdate)
            If currentDbVersion < 1673 Then successfulUpdate = If(Version1300.Update1673() = False, False, successfulUpdate)
            If currentDbVersion < 1674 Then successfulUpdate = If(Version1300.Update1674() = False, False, successfulUpdate)
            If currentDbVersion < 1675 Then successfulUpdate = If(Version1300.Update1675() = False, False, successfulUpdate)
            If currentDbVersion < 1676 Then successfulUpdate = If(Version1300.Update1676() = False, False, successfulUpdate)
            If currentDbVersion < 1677 Then successfulUpdate = If(Version1300.Update1677() = False, False, successfulUpdate)
            If currentDbVersion < 1678 Then successfulUpdate = If(Version1300.Update1678() = False, False, successfulUpdate)

            ' The 1679 slot calls UpdateErrorSettings instead of a numbered step, and its result
            ' does not affect successfulUpdate.
            If currentDbVersion < 1679 Then
                UpdateErrorSettings()
            End If

            If currentDbVersion < 1680 Then successfulUpdate = If(Version1300.Update1680() = False, False, successfulUpdate)
            If currentDbVersion < 1681 Then successfulUpdate = If(Version1300.Update1681() = False, False, successfulUpdate)
            If currentDbVersion < 1682 Then successfulUpdate = If(Version1300.Update1682() = False, False, successfulUpdate)
            If currentDbVersion < 1683 Then successfulUpdate = If(Version1300.Update1683() = False, False, successfulUpdate)
            If currentDbVersion < 1684 Then successfulUpdate = If(Version1300.Update1684() = False, False, successfulUpdate)
            ' This is the only step that receives the starting version, so it can act on where the
            ' database began. There is no 1686 step, so a database stored at 1685 or 1686
            ' continues directly with Update1687.
            If currentDbVersion < 1685 Then successfulUpdate = If(Version1300.Update1685(currentDbVersion) = False, False, successfulUpdate)
            If currentDbVersion < 1687 Then successfulUpdate = If(Version1300.Update1687() = False, False, successfulUpdate)
            If currentDbVersion < 1688 Then successfulUpdate = If(Version1300.Update1688() = False, False, successfulUpdate)
            If currentDbVersion < 1689 Then successfulUpdate = If(Version1300.Update1689() = False, False, successfulUpdate)
            If currentDbVersion < 1690 Then successfulUpdate = If(Version1300.Update1690() = False, False, successfulUpdate)
            If currentDbVersion < 1691 Then successfulUpdate = If(Version1300.Update1691() = False, False, successfulUpdate)
            If currentDbVersion < 1692 Then successfulUpdate = If(Version1300.Update1692() = False, False, successfulUpdate)
            If currentDbVersion < 1693 Then successfulUpdate = If(Version1300.Update1693() = False, False, successfulUpdate)
            If currentDbVersion < 1694 Then successfulUpdate = If(Version1300.Update1694() = False, False, successfulUpdate)
            If currentDbVersion < 1695 Then successfulUpdate = If(Version1300.Update1695() = False, False, successfulUpdate)
            If currentDbVersion < 1696 Then successfulUpdate = If(Version1300.Update1696() = False, False, successfulUpdate)
            If currentDbVersion < 1697 Then successfulUpdate = If(Version1300.Update1697() = False, False, successfulUpdate)
            If currentDbVersion < 1698 Then successfulUpdate = If(Version1300.Update1698() = False, False, successfulUpdate)
            If currentDbVersion < 1699 Then successfulUpdate = If(Version1300.Update1699() = False, False, successfulUpdate)
            If currentDbVersion < 1700 Then successfulUpdate = If(Version1300.Update1700() = False, False, successfulUpdate)
            If currentDbVersion < 1701 Then successfulUpdate = If(Version1300.Update1701() = False, False, successfulUpdate)
            If currentDbVersion < 1702 Then successfulUpdate = If(Version1300.Update1702() = False, False, successfulUpdate)
            If currentDbVersion < 1703 Then successfulUpdate = If(Version1300.Update1703() = False, False, successfulUpdate)
            If currentDbVersion < 1704 Then successfulUpdate = If(Version1300.Update1704() = False, False, successfulUpdate)
            If currentDbVersion < 1705 Then successfulUpdate = If(Version1300.Update1705() = False, False, successfulUpdate)
            If currentDbVersion < 1706 Then successfulUpdate = If(Version1300.Update1706() = False, False, successfulUpdate)
            If currentDbVersion < 1707 Then successfulUpdate = If(Version1300.Update1707() = False, False, successfulUpdate)
            If currentDbVersion < 1708 Then successfulUpdate = If(Version1300.Update1708() = False, False, successfulUpdate)
            If currentDbVersion < 1709 Then successfulUpdate = If(Version1300.Update1709() = False, False, successfulUpdate)
            If currentDbVersion < 1710 Then successfulUpdate = If(Version1300.Update1710() = False, False, successfulUpdate)
            If currentDbVersion < 1711 Then successfulUpdate = If(Version1300.Update1711() = False, False, successfulUpdate)
            If currentDbVersion < 1712 Then successfulUpdate = If(Version1300.Update1712() = False, False, successfulUpdate)
            If currentDbVersion < 1713 Then successfulUpdate = If(Version1300.Update1713() = False, False, successfulUpdate)
            If currentDbVersion < 1714 Then successfulUpdate = If(Version1300.Update1714() = False, False, successfulUpdate)
            If currentDbVersion < 1715 Then successfulUpdate = If(Version1300.Update1715() = False, False, successfulUpdate)
            If currentDbVersion < 1716 Then successfulUpdate = If(Version1300.Update1716() = False, False, successfulUpdate)
            ' The numbering jumps from 1716 to 2106. A database stored at any value from 1716
            ' through 2105, such as 1800, runs Update2106 as its first step and every step after
            ' it.
            If currentDbVersion < 2106 Then successfulUpdate = If(Version1300.Update2106() = False, False, successfulUpdate)
            If currentDbVersion < 2107 Then successfulUpdate = If(Version1300.Update2107() = False, False, successfulUpdate)
            If currentDbVersion < 2108 Then successfulUpdate = If(Version1300.Update2108() = False, False, successfulUpdate)
            If currentDbVersion < 2109 Then successfulUpdate = If(Version1300.Update2109() = False, False, successfulUpdate)
            If currentDbVersion < 2110 Then successfulUpdate = If(Version1300.Update2110() = False, False, successfulUpdate)
            If currentDbVersion < 2111 Then successfulUpdate = If(Version1300.Update2111() = False, False, successfulUpdate)
            If currentDbVersion < 2112 Then successfulUpdate = If(Version1300.Update2112() = False, False, successfulUpdate)
            If currentDbVersion < 2113 Then successfulUpdate = If(Version1300.Update2113() = False, False, successfulUpdate)
            If currentDbVersion < 2114 Then successfulUpdate = If(Version1300.Update2114() = False, False, successfulUpdate)
            If currentDbVersion < 2115 Then successfulUpdate = If(Version1300.Update2115() = False, False, successfulUpdate)
            If currentDbVersion < 2116 Then successfulUpdate = If(Version1300.Update2116() = False, False, successfulUpdate)
            If currentDbVersion < 2117 Then successfulUpdate = If(Version1300.Update2117() = False, False, successfulUpdate)
            If currentDbVersion < 2118 Then successfulUpdate = If(Version1300.Update2118() = False, False, successfulUpdate)
            If currentDbVersion < 2119 Then successfulUpdate = If(Version1300.Update2119() = False, False, successfulUpdate)
            If currentDbVersion < 2120 Then successfulUpdate = If(Version1300.Update2120() = False, False, successfulUpdate)
            If currentDbVersion < 2121 Then successfulUpdate = If(Version1300.Update2121() = False, False, successfulUpdate)
            If currentDbVersion < 2122 Then successfulUpdate = If(Version1300.Update2122() = False, False, successfulUpdate)
            If currentDbVersion < 2123 Then successfulUpdate = If(Version1300.Update2123() = False, False, successfulUpdate)
            If currentDbVersion < 2124 Then successfulUpdate = If(Version1300.Update2124() = False, False, successfulUpdate)
            If currentDbVersion < 2125 Then successfulUpdate = If(Version1300.Update2125() = False, False, successfulUpdate)
            If currentDbVersion < 2126 Then successfulUpdate = If(Version1300.Update2126() = False, False, successfulUpdate)
            If currentDbVersion < 2127 Then successfulUpdate = If(Version1300.Update2127() = False, False, successfulUpdate)
            If currentDbVersion < 2128 Then successfulUpdate = If(Version1300.Update2128() = False, False, successfulUpdate)
            If currentDbVersion < 2129 Then successfulUpdate = If(Version1300.Update2129() = False, False, successfulUpdate)
            If currentDbVersion < 2130 Then successfulUpdate = If(Version1300.Update2130() = False, False, successfulUpdate)
            If currentDbVersion < 2131 Then successfulUpdate = If(Version1300.Update2131() = False, False, successfulUpdate)
            If currentDbVersion < 2132 Then successfulUpdate = If(Version1300.Update2132() = False, False, successfulUpdate)
            If currentDbVersion < 2133 Then successfulUpdate = If(Version1300.Update2133() = False, False, successfulUpdate)
            If currentDbVersion < 2134 Then successfulUpdate = If(Version1300.Update2134() = False, False, successfulUpdate)
            If currentDbVersion < 2135 Then successfulUpdate = If(Version1300.Update2135() = False, False, successfulUpdate)
            If currentDbVersion < 2136 Then successfulUpdate = If(Version1300.Update2136() = False, False, successfulUpdate)
            If currentDbVersion < 2137 Then successfulUpdate = If(Version1300.Update2137() = False, False, successfulUpdate)
            If currentDbVersion < 2138 Then successfulUpdate = If(Version1300.Update2138() = False, False, successfulUpdate)
            If currentDbVersion < 2139 Then successfulUpdate = If(Version1300.Update2139() = False, False, successfulUpdate)
            If currentDbVersion < 2140 Then successfulUpdate = If(Version1300.Update2140() = False, False, successfulUpdate)
            If currentDbVersion < 2141 Then successfulUpdate = If(Version1300.Update2141() = False, False, successfulUpdate)
            If currentDbVersion < 2142 Then successfulUpdate = If(Version1300.Update2142() = False, False, successfulUpdate)
            If currentDbVersion < 2143 Then successfulUpdate = If(Version1300.Update2143() = False, False, successfulUpdate)
            If currentDbVersion < 2144 Then successfulUpdate = If(Version1300.Update2144() = False, False, successfulUpdate)
            If currentDbVersion < 2145 Then successfulUpdate = If(Version1300.Update2145() = False, False, successfulUpdate)
            If currentDbVersion < 2146 Then successfulUpdate = If(Version1300.Update2146() = False, False, successfulUpdate)
            If currentDbVersion < 2147 Then successfulUpdate = If(Version1300.Update2147() = False, False, successfulUpdate)
            If currentDbVersion < 2148 Then successfulUpdate = If(Version1300.Update2148() = False, False, successfulUpdate)
            If currentDbVersion < 2149 Then successfulUpdate = If(Version1300.Update2149() = False, False, successfulUpdate)
            If currentDbVersion < 2150 Then successfulUpdate = If(Version1300.Update2150() = False, False, successfulUpdate)
            If currentDbVersion < 2151 Then successfulUpdate = If(Version1300.Update2151() = False, False, successfulUpdate)
            If currentDbVersion < 2152 Then successfulUpdate = If(Version1300.Update2152() = False, False, successfulUpdate)
            If currentDbVersion < 2153 Then successfulUpdate = If(Version1300.Update2153() = False, False, successfulUpdate)
            If currentDbVersion < 2154 Then successfulUpdate = If(Version1300.Update2154() = False, False, successfulUpdate)
            If currentDbVersion < 2155 Then successfulUpdate = If(Version1300.Update2155() = False, False, successfulUpdate)
            If currentDbVersion < 2156 Then successfulUpdate = If(Version1300.Update2156() = False, False, successfulUpdate)
            If currentDbVersion < 2157 Then successfulUpdate = If(Version1300.Update2157() = False, False, successfulUpdate)
            If currentDbVersion < 2158 Then successfulUpdate = If(Version1300.Update2158() = False, False, successfulUpdate)
            If currentDbVersion < 2159 Then successfulUpdate = If(Version1300.Update2159() = False, False, successfulUpdate)
            If currentDbVersion < 2160 Then successfulUpdate = If(Version1300.Update2160() = False, False, successfulUpdate)
            If currentDbVersion < 2161 Then successfulUpdate = If(Version1300.Update2161() = False, False, successfulUpdate)
            If currentDbVersion < 2162 Then successfulUpdate = If(Version1300.Update2162() = False, False, successfulUpdate)
            If currentDbVersion < 2163 Then successfulUpdate = If(Version1300.Update2163() = False, False, successfulUpdate)
            If currentDbVersion < 2164 Then successfulUpdate = If(Version1300.Update2164() = False, False, successfulUpdate)
            If currentDbVersion < 2165 Then successfulUpdate = If(Version1300.Update2165() = False, False, successfulUpdate)
            If currentDbVersion < 2166 Then successfulUpdate = If(Version1300.Update2166() = False, False, successfulUpdate)
            If currentDbVersion < 2167 Then successfulUpdate = If(Version1300.Update2167() = False, False, successfulUpdate)
            If currentDbVersion < 2168 Then successfulUpdate = If(Version1300.Update2168() = False, False, successfulUpdate)
            If currentDbVersion < 2169 Then successfulUpdate = If(Version1300.Update2169() = False, False, successfulUpdate)
            If currentDbVersion < 2170 Then successfulUpdate = If(Version1300.Update2170() = False, False, successfulUpdate)
            If currentDbVersion < 2171 Then successfulUpdate = If(Version1300.Update2171() = False, False, successfulUpdate)
            ' The version is raised only when no step failed. After a failure the stored version
            ' stays at its old value, so on the next start every step from that old value runs
            ' again, including those that succeeded this time.
            If successfulUpdate = True Then
                SetDBVersion(updateDbVersion)
                AppLogManager.Info("SUITE DBUPDATE SUCCESSFUL")
            Else
                ' Error text collects on the shared Version1300.updateErrors field across all the
                ' steps in this run.
                AppLogManager.Info("SUITE DBUPDATE ERRORS:" & Version1300.updateErrors)
                ' It is cleared after logging so the next update run starts with empty error text.
                ' This happens only on the failure branch.
                Version1300.updateErrors = ""
            End If

            ' Check if a migration should be done
            Dim calcMethodMigrationIsOverParam = GlobalParameterManager.GetGlobalParameter("CALCULATE_METHOD_MIGRATION_OVER")
            ' The migration is skipped only when the stored value is exactly "1". Nothing, an
            ' empty string or any other value causes it to run. This check sits inside the
            ' pending-update block, so it is reached only on a start where a schema update was
            ' due.
            Dim calcMethodMigrationIsDone = calcMethodMigrationIsOverParam.value

            ' The Is Nothing test comes first and OrElse short-circuits, so Equals is never called
            ' on Nothing.
            If (calcMethodMigrationIsDone Is Nothing OrElse calcMethodMigrationIsDone.Equals(String.Empty) OrElse (Not calcMethodMigrationIsDone.Equals("1"))) Then
                ' The worker-style methods are called directly and in order on the current thread.
                ' DoWork finishes before RunWorkerCompleted runs, and JahreDavorSperren runs after
                ' both.
                Call NeuCalc_DoWork(True, False)
                Call NeuCalc_RunWorkerCompleted()
                ' Starting Presets for calculations just in case needed
                Call JahreDavorSperren()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the shared connection field itself, so callers get the same instance that the update
    ''' and the existence checks use.
    ''' </summary>
    Public Function GetConnection() As DatabaseConnection
        Return _connection
    End Function

    ''' <summary>
    ''' Returns False when no view of that name exists, and also when any exception is raised, such
    ''' as a failed connect. So False can mean either missing or not checkable. The error is logged
    ''' in that case. The query uses SqlClient with the shared connection string, so it runs against
    ''' SQL Server.
    ''' </summary>
    Public Function ExistView(ByVal viewName As String) As Boolean
        Dim result As Boolean = True
        Try
            Using connection As SqlConnection = New SqlConnection(_connection.ConnectionString)
            Using command As SqlCommand = New SqlCommand()
            command.CommandText = "IF OBJECT_ID(@objectName, 'V') IS NOT NULL SELECT 'OK'"
            ' The name goes in as a parameter rather than being spliced into the SQL text. A
            ' Nothing name becomes an empty string, for which OBJECT_ID yields NULL, so the result
            ' is False.
            command.Parameters.AddWithValue("@objectName", If(viewName, String.Empty))
            command.CommandType = CommandType.Text
            command.Connection = connection
            connection.Open()

            ' SELECT 'OK' runs only when OBJECT_ID finds a view. Otherwise the batch produces no
            ' rows, and HasRows alone decides the result.
            If command.ExecuteReader().HasRows = False Then
                result = False
            End If

            connection.Close()
            End Using
            End Using
        Catch ex As Exception
            ' Any failure counts as not existing, so callers cannot tell an absent view from a
            ' connection error.
            result = False
            AppLogManager.Error(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Works the same way as ExistView, except that the OBJECT_ID type is 'P', which matches stored
    ''' procedures only. A Nothing name becomes an empty string and yields False, and any exception
    ''' is logged and also yields False.
    ''' </summary>
    Public Function ExistStoredProcedure(ByVal storedProcName As String) As Boolean
        Dim result = True

        Try
            Using connection As SqlConnection = New SqlConnection(_connection.ConnectionString)
            Using command As SqlCommand = New SqlCommand()
            command.CommandText = "IF OBJECT_ID(@objectName, 'P') IS NOT NULL SELECT 'OK'"
            command.Parameters.AddWithValue("@objectName", If(storedProcName, String.Empty))
            command.CommandType = CommandType.Text
            command.Connection = connection
            connection.Open()

            ' No row means OBJECT_ID returned NULL, so the procedure is reported as missing.
            If command.ExecuteReader().HasRows = False Then
                result = False
            End If

            connection.Close()
            End Using
            End Using
        Catch ex As Exception
            ' An exception gives the same False as a missing procedure. The log entry is the only
            ' way to tell the two apart.
            result = False
            AppLogManager.Error(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Replaces the shared connection with one built for the given engine. MySQL and MsSQL each map
    ''' to their own connection class. Any other engine value throws NotImplementedException before
    ''' the assignment, so the previous _connection is kept.
    ''' </summary>
    Private Sub SetDatabaseConnection(ByVal db_engine As DbEngine, ByVal connStr As String)
        Select Case db_engine
            Case DbEngine.MySQL
                _connection = New MySqlDatabaseConnection(connStr)
            Case DbEngine.MsSQL
                _connection = New MsSqlDatabaseConnection(connStr)
            Case Else
                Throw New NotImplementedException
        End Select
    End Sub

#End Region

End Class
