' Typed collection of UserDayInformation records, adding no behavior to List.
Imports EvroLor.UserManagement
Imports EvroLor.Utils

Public Class UserDayInformationList
    Inherits List(Of UserDayInformation)

End Class
