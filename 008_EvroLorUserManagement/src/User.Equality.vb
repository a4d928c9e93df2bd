Namespace EvroLor.UserManagement

    Partial Public Class User

        ''' <summary>
        ''' Users are the same user when their IDs match: lists are loaded afresh, so one person
        ''' comes as several objects. Nothing equals only Nothing.
        ''' </summary>
        Public Shared Operator =(a As User, b As User) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.ID = b.ID
        End Operator

        Public Shared Operator <>(a As User, b As User) As Boolean
            Return Not a = b
        End Operator

    End Class

End Namespace
