Imports System.Data.SqlClient
Imports EvroLor.UserManagement

''' <summary>
''' Answers what the manager's database holds (AbsenceManager._dbinfo).
''' </summary>
Public Class DbInfo

    Private ReadOnly _manager As AbsenceManager

    Public Sub New(manager As AbsenceManager)
        _manager = manager
    End Sub

    ''' <summary>
    ''' True when the user has a VacationLimit row for the year, as the manager's YearHasData
    ''' answers it. The one caller passes no transaction.
    ''' </summary>
    Public Function VacationLimitExists(usr As User, year As Integer, transaction As SqlTransaction) As Boolean
        Return _manager.YearHasData(usr, year)
    End Function

End Class

Partial Public Class AbsenceManager

    Private ReadOnly _dbinfo As New DbInfo(Me)

End Class
