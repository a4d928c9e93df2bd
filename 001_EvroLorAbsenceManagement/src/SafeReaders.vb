Imports System.Data
Imports EvroLor.Utils.Data.BL

''' <summary>
''' Readers for one named column of the current DataTableReader row. The nullable variants return
''' Nothing, the OrDefault variants return defaultValue, and the OrError variants throw. In the
''' non-nullable functions, Return Nothing yields the type's zero value (0 or False), not a null.
''' </summary>
Module SafeReaders

    ''' <summary>
    ''' ULONG value zero, mainly for usage inside a function call. Otherwise you just write it manually, you're not lazy.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const ULZERO As ULong = 0

#Region "Get using PRIMITIVES"

    ''' <summary>
    ''' Throws away error, logs missing values and optionally defaults everything.
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValueAsUlong(dr As System.Data.DataTableReader, key As String) As ULong?

        Try

            ' The indexer throws for an unknown column name or when there is no current row. The
            ' Catch turns that into the log line and Nothing.
            Dim obj As Object = dr(key)

            If IsDBNull(obj) Then Return Nothing

            Dim check As ULong

            ' Parsing goes through the text form with the current culture. " 42 " gives 42, while
            ' "-1", "4.0" or a value above ULong.MaxValue give Nothing without logging.
            If Not ULong.TryParse(obj.ToString.Trim, check) Then
                Return Nothing
            End If

            Return check

        Catch
            AppLogManager.Important("GetValueAsUlong; Missing value: " & key)
            Return Nothing

        End Try


    End Function

    ''' <summary>
    ''' Throws an exception if the value is missing, NULL or not an unsigned 64-bit integer.
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValueAsUlongOrError(dr As System.Data.DataTableReader, key As String) As ULong

        Try

            Dim obj As Object = dr(key)

            If IsDBNull(obj) Then
                Throw New InvalidDatabaseNullException("Value " & key & " was NULL")
            End If

            Dim check As ULong

            If Not ULong.TryParse(obj.ToString.Trim, check) Then
                Throw New InvalidDatabaseCastException("Value " & key & " was not an unsigned 64-bit integer")
            End If

            Return check

        Catch
            Throw New MissingDatabaseValueException("Missing value: " & key)

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns [defaultValue] for NULL or invalid values. Logs missing values and returns 0 for them.
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <param name="key"></param>
    ''' <param name="defaultValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValueAsUlongOrDefault(dr As System.Data.DataTableReader, key As String, Optional defaultValue As ULong = Nothing) As ULong

        Try

            Dim obj As Object = dr(key)

            ' When omitted, defaultValue is 0, so a NULL and a stored 0 look the same unless the
            ' caller passes a distinct default.
            If IsDBNull(obj) Then Return defaultValue

            Dim check As ULong

            If Not ULong.TryParse(obj.ToString.Trim, check) Then
                Return defaultValue
            End If

            Return check

        Catch

            AppLogManager.Important("GetValueAsUlongOrDefault; Missing value: " & key)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Throws away error, logs missing values and optionally defaults everything.
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValueAsInteger(dr As System.Data.DataTableReader, key As String) As Integer?

        Try

            Dim obj As Object = dr(key)

            If IsDBNull(obj) Then Return Nothing

            Dim check As Integer

            If Not Integer.TryParse(obj.ToString.Trim, check) Then
                Return Nothing
            End If

            Return check

        Catch
            AppLogManager.Important("GetValueAsInteger; Missing value: " & key)
            Return Nothing

        End Try


    End Function

    ''' <summary>
    ''' Returns 0 instead of throwing an exception.
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValueAsIntegerOrNull(dr As System.Data.DataTableReader, key As String) As Integer

        Try

            Dim obj As Object = dr(key)

            ' The Integer return type turns Nothing into 0. NULL, unparsable text and a missing
            ' column all give 0, and none of them is logged.
            If IsDBNull(obj) Then Return Nothing

            Dim check As Integer

            If Not Integer.TryParse(obj.ToString.Trim, check) Then
                Throw New InvalidDatabaseCastException("Value " & key & " was not a 32-bit integer")
            End If

            Return check

        Catch

            Return 0

        End Try


    End Function


    ''' <summary>
    ''' Throws an exception if the value is missing, NULL or not a 32-bit integer.
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValueAsIntegerOrError(dr As System.Data.DataTableReader, key As String) As Integer

        Try

            Dim obj As Object = dr(key)

            If IsDBNull(obj) Then
                Throw New InvalidDatabaseNullException("Value " & key & " was NULL")
            End If

            Dim check As Integer

            If Not Integer.TryParse(obj.ToString.Trim, check) Then
                Throw New InvalidDatabaseCastException("Value " & key & " was not a 32-bit integer")
            End If

            Return check

        Catch
            ' This Catch also catches the NULL and cast exceptions thrown above. Callers therefore
            ' only ever receive MissingDatabaseValueException, whose message names just the key.
            Throw New MissingDatabaseValueException("Missing value: " & key)

        End Try


    End Function

    ''' <summary>
    ''' Returns [defaultValue] for NULL or invalid values. Logs missing values and returns 0 for them.
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <param name="key"></param>
    ''' <param name="defaultValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValueAsIntegerOrDefault(dr As System.Data.DataTableReader, key As String, Optional defaultValue As Integer = Nothing) As Integer

        Try

            Dim obj As Object = dr(key)

            If IsDBNull(obj) Then Return defaultValue

            Dim check As Integer

            If Not Integer.TryParse(obj.ToString.Trim, check) Then
                Return defaultValue
            End If

            Return check

        Catch
            AppLogManager.Important("GetValueAsIntegerOrDefault; Missing value: " & key)
            Return Nothing

        End Try


    End Function

    ''' <summary>
    ''' Throws away error, logs missing values and optionally defaults everything.
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValueAsDecimal(dr As System.Data.DataTableReader, key As String) As Decimal?

        Try

            Dim obj As Object = dr(key)

            If IsDBNull(obj) Then Return Nothing

            ' Convert.ToDecimal uses the current culture for strings and throws on overflow or
            ' non-numeric input. Those cases are logged as "Missing value" even though the column
            ' exists.
            Return Convert.ToDecimal(obj)

        Catch
            AppLogManager.Important("GetValueAsDecimal; Missing value: " & key)
            Return Nothing

        End Try


    End Function

    ''' <summary>
    ''' Logs and throws an exception if the value is missing, NULL or not a valid decimal.
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValueAsDecimalOrError(dr As System.Data.DataTableReader, key As String) As Decimal

        Try

            Dim obj As Object = dr(key)

            If IsDBNull(obj) Then
                Throw New InvalidDatabaseNullException("Value " & key & " was NULL")
            End If

            Return Convert.ToDecimal(obj)

        Catch

            AppLogManager.Important("GetValueAsDecimalOrError; Value " & key & " was not a valid decimal value" & key)
            ' Every failure, including NULL and an unknown column, leaves as
            ' InvalidDatabaseCastException after logging.
            Throw New InvalidDatabaseCastException("Value " & key & " was not a valid decimal value")

        End Try


    End Function

    ''' <summary>
    ''' Throws away error, logs missing values and returns [defaultValue] instead of error.
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <param name="key"></param>
    ''' <param name="defaultValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValueAsDecimalOrDefault(dr As System.Data.DataTableReader, key As String, Optional defaultValue As Decimal = Nothing) As Decimal

        Try

            Dim obj As Object = dr(key)

            If IsDBNull(obj) Then Return defaultValue

            Return Convert.ToDecimal(obj)

        Catch

            AppLogManager.Important("GetValueAsDecimalOrDefault; Missing value: " & key)
            ' Unlike the integer and ULong OrDefault variants, a missing column or failed
            ' conversion here returns defaultValue rather than 0.
            Return defaultValue

        End Try


    End Function

    ''' <summary>
    ''' Throws away error, logs missing values and optionally defaults everything.
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValueAsDateTime(dr As System.Data.DataTableReader, key As String) As DateTime?

        Try
            Dim index As Integer = dr.GetOrdinal(key)
            If dr.IsDBNull(index) Then Return Nothing


            ' GetDateTime throws InvalidCastException when the stored value is not a DateTime, for
            ' example a text column. The handler below then parses the text instead.
            Return dr.GetDateTime(index)

        Catch ex As InvalidCastException
            ' This handler must stay before the general Catch, or text dates would never be
            ' parsed. Each fallback is logged as an error even when parsing succeeds.
            AppLogManager.Error(ex, "GetValueAsDateTime; Not a true datetime: " & key)

            Dim check As DateTime
            ' This runs inside a Catch block, so an exception thrown here is not handled by the
            ' general Catch below and reaches the caller.
            If Not DateTime.TryParse(dr(key).ToString.Trim, check) Then
                Return Nothing
            End If
            Return check

        Catch
            AppLogManager.Important("GetValueAsDateTime; Missing value: " & key)
            Return Nothing

        End Try


    End Function

    ''' <summary>
    ''' Throws an exception if the value is missing, NULL or not a valid DateTime.
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValueAsDateTimeOrError(dr As System.Data.DataTableReader, key As String) As DateTime

        Try

            Dim index As Integer = dr.GetOrdinal(key)

            If dr.IsDBNull(index) Then
                Throw New InvalidDatabaseNullException("Value " & key & " was NULL")
            End If


            Return dr.GetDateTime(index)

        Catch ex As InvalidCastException
            AppLogManager.Error(ex)

            Dim check As DateTime

            If Not DateTime.TryParse(dr(key).ToString.Trim, check) Then
                Throw New InvalidDatabaseCastException("Value " & key & " was not a valid DateTime")
            End If

            Return check


        Catch
            ' A NULL arrives here and leaves as MissingDatabaseValueException. Unparsable text
            ' leaves as InvalidDatabaseCastException from the handler above, which this Catch
            ' cannot intercept.
            Throw New MissingDatabaseValueException("Missing value: " & key)

        End Try


    End Function

    ''' <summary>
    ''' Throws away error, logs missing values and optionally defaults everything.
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValueAsBoolean(dr As System.Data.DataTableReader, key As String) As Boolean?

        Try

            Dim obj As Object = dr(key)

            If IsDBNull(obj) Then Return Nothing

            ' Only 0, 1, TRUE and FALSE are accepted, in any case, after trimming; a bit column
            ' reads as "True" or "False". Values such as "yes", "2" or "-1" give Nothing without
            ' logging.
            Select Case obj.ToString.Trim.ToUpperInvariant()
                Case "0", "FALSE"
                    Return False
                Case "1", "TRUE"
                    Return True
                Case Else
                    Return Nothing
            End Select


        Catch
            AppLogManager.Important("GetValueAsBoolean; Missing value: " & key)
            Return Nothing

        End Try


    End Function

    ''' <summary>
    ''' Throws an exception if the value is missing, NULL or not a boolean value.
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValueAsBooleanOrError(dr As System.Data.DataTableReader, key As String) As Boolean

        Try

            Dim obj As Object = dr(key)

            If IsDBNull(obj) Then
                Throw New InvalidDatabaseNullException("Value " & key & " was NULL")
            End If

            Select Case obj.ToString.Trim.ToUpperInvariant()
                Case "0", "FALSE"
                    Return False
                Case "1", "TRUE"
                    Return True
                Case Else
                    Throw New InvalidDatabaseCastException("Value " & key & " was not a boolean value")
            End Select


        Catch
            ' This Catch replaces the NULL and cast exceptions thrown above, so callers see only
            ' MissingDatabaseValueException.
            Throw New MissingDatabaseValueException("Missing value: " & key)

        End Try


    End Function

    ''' <summary>
    ''' Returns [defaultValue] for NULL or invalid values. Logs missing values and returns False for them.
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <param name="key"></param>
    ''' <param name="defaultValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValueAsBooleanOrDefault(dr As System.Data.DataTableReader, key As String, Optional defaultValue As Boolean = Nothing) As Boolean

        Try

            Dim obj As Object = dr(key)

            If IsDBNull(obj) Then Return defaultValue

            Select Case obj.ToString.Trim.ToUpperInvariant()
                Case "0", "FALSE"
                    Return False
                Case "1", "TRUE"
                    Return True
                Case Else
                    Return defaultValue
            End Select


        Catch
            AppLogManager.Important("GetValueAsBooleanOrDefault; Missing value: " & key)
            Return Nothing

        End Try


    End Function

    ''' <summary>
    ''' Throws away error and logs it, a typical String.Empty is returned. 
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValueAsString(dr As System.Data.DataTableReader, key As String) As String

        Try
            ' DBNull converts to an empty string, so NULL and an empty value both return
            ' String.Empty.
            Return dr(key).ToString

        Catch
            AppLogManager.Important("GetValueAsString; Missing value: " & key)
            Return String.Empty

        End Try


    End Function

    ''' <summary>
    ''' Returns NULL if database is NULL, returns the String otherwise. Throws away error and logs.
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValueAsStringOrNull(dr As System.Data.DataTableReader, key As String) As String

        Try
            If IsDBNull(dr(key)) Then
                Return Nothing
            End If

            Return dr(key).ToString

        Catch
            AppLogManager.Important("GetValueAsStringOrNull; Missing value: " & key)
            ' A missing column returns String.Empty here, while GetValue returns Nothing for the
            ' same case.
            Return String.Empty

        End Try


    End Function

    ''' <summary>
    ''' Returns NULL if database is NULL, returns the String otherwise. Throws away error and logs.
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValue(dr As System.Data.DataTableReader, key As String) As String

        Try
            Dim obj = dr(key)
            If IsDBNull(obj) Then
                Return Nothing
            End If

            Return obj.ToString

        Catch
            AppLogManager.Important("GetValue; Missing value: " & key)
            Return Nothing

        End Try


    End Function


#Region "Try Fetch Value and Log"

    ''' <summary>
    ''' Checks the type of [obj] and tries to convert the value of [key] to the same type.
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <param name="key"></param>
    ''' <param name="obj"></param>
    ''' <param name="defaultValue"></param>
    ''' <returns>True if value was successfully converted, otherwise false</returns>
    ''' <remarks>
    ''' If the database value is NULL, [obj] will contain [defaultValue].
    ''' </remarks>
    Public Function TryGetValue(dr As System.Data.DataTableReader, key As String, ByRef obj As Object, Optional ByRef defaultValue As Object = Nothing) As Boolean

        Try

            ' obj must already hold a value, because its runtime type picks the conversion target.
            ' If obj is Nothing, GetType throws, obj stays unchanged and the function returns
            ' False.
            Dim type As Type = obj.GetType()
            Dim v As Object = dr(key)

            If IsDBNull(v) Then
                ' The function returns False even after assigning the default, so True means a
                ' real non-NULL value was converted. With no default and a value-type obj,
                ' ChangeType(Nothing) throws and obj keeps its old value.
                obj = Convert.ChangeType(defaultValue, type)
                Return False
            End If

            ' With obj = 0 (Integer), a column holding "15" gives obj = 15. A column holding "abc"
            ' throws, is logged, and leaves obj as it was.
            obj = Convert.ChangeType(v, type)

            Return True

        Catch ex As Exception
            AppLogManager.Error(ex)
            AppLogManager.Important("TryGetValue; Missing value or wrong default value: " & key)
            Return False

        End Try

    End Function

#End Region

#End Region

End Module

<Serializable> _
Public Class InvalidDatabaseNullException
    Inherits Exception

    Public Sub New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
    End Sub

    ''' <summary>
    ''' Needed to rebuild the exception when it is deserialized, for example across AppDomain
    ''' boundaries; the Serializable attribute alone does not provide it.
    ''' </summary>
    Protected Sub New(ByVal info As Runtime.Serialization.SerializationInfo, _
       ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

End Class

<Serializable> _
Public Class InvalidDatabaseCastException
    Inherits Exception

    Public Sub New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
    End Sub

    Protected Sub New(ByVal info As Runtime.Serialization.SerializationInfo, _
       ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

End Class

<Serializable> _
Public Class MissingDatabaseValueException
    Inherits Exception

    Public Sub New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
    End Sub

    Protected Sub New(ByVal info As Runtime.Serialization.SerializationInfo, _
       ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

End Class
