Imports System.Data.SqlClient
Imports NorvivexSecurityManager

Public Class clsCallCenterMassage

    ' Summary:
    ' init some simple property for Connection to data base
    ' to comunicate with data base
    ' 
    Private m_connection As SqlConnection
    ''' <summary>
    ''' One command object is created lazily and reused by GetMessageInfo, SaveComment and SetField.
    ''' Each call overwrites its text and connection, and the two update methods clear its
    ''' parameters before adding their own.
    ''' </summary>
    Private m_command As SqlCommand

    ' Summary:
    ' it is ojected from Connection Control Class 
    Private m_sql As clsSQLConnection


    ''' <summary>
    ''' One row of the CallCenterMessage data as GetMessageInfo fills it. NULL columns arrive as 0,
    ''' False or an empty string rather than Nothing.
    ''' </summary>
    Public Structure TCallCenterMessage
        Public m_sName As String
        Public m_iMessageId As Integer
        Public m_sCo As String
        Public m_sRawMessage As String
        ''' <summary>
        ''' Holds the StartDate integer as text, with the digits in the year, month, day order that
        ''' GetFarsiDate splits, e.g. "20240320".
        ''' </summary>
        Public m_sStartDate As String
        ''' <summary>
        ''' Persian-calendar date packed the same way and stored as text, or "0" when the start date
        ''' is missing or does not form a valid date.
        ''' </summary>
        Public m_sPersianStartDate As String
        ''' <summary>
        ''' Always at least six digits, zero-padded on the left: a StartTime of 93005 becomes
        ''' "093005".
        ''' </summary>
        Public m_sStartTime As String
        Public m_sExt As String
        Public m_iDirection As Integer
        Public m_sCallNumber As String
        ''' <summary>
        ''' Filled from the CallerID column.
        ''' </summary>
        Public m_sCid As String
        Public m_iRing As Integer
        Public m_iDuration As Integer
        Public m_bIsInternal As Boolean
        Public m_bInTransfer As Boolean
        Public m_bIsNotanswered As Boolean
        Public m_iRelatedId As Integer
        Public m_sPalse As String
        ' Summary:
        ' user comment for a spesial call in call center table
        Public m_sComment As String
    End Structure

    ''' <summary>
    ''' Converts a yyyymmdd Gregorian integer to the same packed form in the Persian calendar. A
    ''' value of 0, DBNull, or any value that is not a valid date (month 13, day 32, year 0) gives 0
    ''' instead of throwing.
    ''' </summary>
    Private Function GetFarsiDate(ByVal o As Object) As Integer
        Dim iPersianDate As Integer
        Dim iDate As Integer
        iDate = CheckDBNull(o, "SYSTEM.INT32")

        If iDate = 0 Then

            Return 0
        Else

            Try
                Dim pc As New Globalization.PersianCalendar()
                ' Digit split for 20240320: 20240320 \ 10000 = 2024, 20240320 \ 100 Mod 100 = 3,
                ' and 20240320 Mod 100 = 20.
                Dim d As New Date(iDate \ 10000, iDate \ 100 Mod 100, iDate Mod 100)
                ' Repacks as year*10000 + month*100 + day, so Persian year 1403, month 1, day 1
                ' yields 14030101.
                iPersianDate = (pc.GetYear(d) * 100 + pc.GetMonth(d)) * 100 + pc.GetDayOfMonth(d)

                Return iPersianDate
            Catch ex As Exception
                Return 0

            End Try


        End If

    End Function

    ''' <summary>
    ''' Returns non-null values unchanged and leaves the typing to the caller's implicit conversion.
    ''' DBNull is replaced by a default chosen from the type name, ignoring case: 0 for
    ''' SYSTEM.INT32, False for SYSTEM.BOOL, an empty string for SYSTEM.STRING, and the string "0"
    ''' for any other name.
    ''' </summary>
    Private Function CheckDBNull(ByVal o As Object, ByVal TargetType As String) As Object
        Dim sTypeName As String

        If Not IsDBNull(o) Then
            Return o
        End If
        sTypeName = TargetType.ToUpper()
        If sTypeName = "SYSTEM.INT32" Then Return 0
        If sTypeName = "SYSTEM.BOOL" Then Return False
        If sTypeName = "SYSTEM.STRING" Then Return ""
        Return "0"

    End Function

    ' Summary:
    ' get messages Information 
    Public Function GetMessageInfo(ByVal sConnectionString As String, ByVal sQuery As String) As TCallCenterMessage
        Dim iStartTime As Integer
        Dim dr As SqlDataReader
        Dim callCenterMessage As TCallCenterMessage
        Try
            ' The connection string is set on clsSQLConnection itself rather than on m_sql, so it
            ' applies to every user of that class until it is set again.
            clsSQLConnection.sConnectionString = sConnectionString

            If m_sql Is Nothing Then
                m_sql = New clsSQLConnection()
            End If
            If m_command Is Nothing Then
                m_command = New SqlCommand()
            End If
            m_connection = m_sql.SimpleConnectToDB(m_connection)

            m_command.CommandText = sQuery
            m_connection = m_sql.SimpleConnectToDB(m_connection)
            dr = Nothing
            Try
                m_command.Connection = m_connection
                ' CloseConnection ties the connection to the reader, so the Finally block that
                ' closes the reader also closes the connection.
                dr = m_command.ExecuteReader(CommandBehavior.CloseConnection)

                ' Only the first row is read. With no rows the function ends without a Return, so
                ' the caller gets a default TCallCenterMessage whose numbers are 0, booleans False
                ' and strings Nothing.
                If dr.HasRows = True Then
                    dr.Read()
                    callCenterMessage = New TCallCenterMessage
                    callCenterMessage.m_bInTransfer = CheckDBNull(dr("IsTransfer"), "SYSTEM.BOOL")
                    callCenterMessage.m_bIsInternal = CheckDBNull(dr("IsInternal"), "SYSTEM.BOOL")
                    callCenterMessage.m_bIsNotanswered = CheckDBNull(dr("IsNotAnswer"), "SYSTEM.BOOL")
                    callCenterMessage.m_iDirection = CheckDBNull(dr("Direction"), "SYSTEM.INT32")
                    callCenterMessage.m_iDuration = CheckDBNull(dr("Duration"), "SYSTEM.INT32")
                    callCenterMessage.m_iMessageId = CheckDBNull(dr("MessageId"), "SYSTEM.INT32")
                    callCenterMessage.m_iRelatedId = CheckDBNull(dr("RelatedId"), "SYSTEM.INT32")
                    callCenterMessage.m_iRing = CheckDBNull(dr("Ring"), "SYSTEM.INT32")
                    callCenterMessage.m_sCallNumber = CheckDBNull(dr("CallNumber"), "SYSTEM.STRING")
                    callCenterMessage.m_sCid = CheckDBNull(dr("CallerID"), "SYSTEM.STRING")
                    callCenterMessage.m_sCo = CheckDBNull(dr("Co"), "SYSTEM.STRING")
                    callCenterMessage.m_sComment = CheckDBNull(dr("Comment"), "SYSTEM.STRING")
                    callCenterMessage.m_sExt = CheckDBNull(dr("Ext"), "SYSTEM.STRING")
                    callCenterMessage.m_sName = CheckDBNull(dr("PhoneBookName"), "SYSTEM.STRING")
                    callCenterMessage.m_sPalse = CheckDBNull(dr("Pals"), "SYSTEM.STRING")
                    ' StartDate is read with an integer default, so a NULL date is stored here as
                    ' "0" and then yields 0 from GetFarsiDate.
                    callCenterMessage.m_sStartDate = CheckDBNull(dr("StartDate"), "SYSTEM.INT32")
                    ' The text form goes back in. GetFarsiDate turns it into an integer again, and
                    ' its integer result is stored as text.
                    callCenterMessage.m_sPersianStartDate = GetFarsiDate(callCenterMessage.m_sStartDate)
                    callCenterMessage.m_sRawMessage = CheckDBNull(dr("RawMessage"), "SYSTEM.STRING")
                    iStartTime = CheckDBNull(dr("StartTime"), "SYSTEM.INT32")
                    callCenterMessage.m_sStartTime = iStartTime.ToString("000000")
                    Return callCenterMessage
                End If
            Catch ex As Exception
                Throw
            Finally
                If dr Is Nothing OrElse dr.IsClosed Then
                Else
                    dr.Close()
                End If
            End Try
        Catch ex As Exception
            Throw
        End Try
    End Function
    ' Summary:
    ' save new Comment for a spesial call in call center table
    Public Function SaveComment(ByVal sConnectionstring As String, ByVal nMessageId As Integer, ByVal sNewComment As String) As Boolean
        ' Any failure, including a failed connection or update, returns False instead of throwing,
        ' so callers learn only success or failure.
        Try
            clsSQLConnection.sConnectionString = sConnectionstring

            If m_command Is Nothing Then
                m_command = New SqlCommand()
            End If
            m_connection = m_sql.SimpleConnectToDB(m_connection)

            m_command.Connection = m_connection
            ' The id is an Integer, so concatenating it adds only digits and an optional minus
            ' sign. The comment text goes through a parameter, and Nothing is stored as an empty
            ' string.
            m_command.CommandText = "Update CallCenterMessage Set Comment = @Comment Where MessageId = " & nMessageId.ToString()
            ' Clearing is needed because the command is shared; without it, parameters from an
            ' earlier SaveComment or SetField call would stay attached.
            m_command.Parameters.Clear()
            m_command.Parameters.AddWithValue("@Comment", If(sNewComment, ""))

            m_command.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes one column of one CallCenterMessage row, chosen by name. Returns True on success and
    ''' False on any exception, including a Nothing sValue or sFieldName.
    ''' </summary>
    Public Function SetField(ByVal sConnectionstring As String, ByVal nMessageId As Integer, ByVal sFieldName As String, ByVal sValue As String, ByVal bIsString As Boolean) As Boolean
        Try
            clsSQLConnection.sConnectionString = sConnectionstring

            If m_command Is Nothing Then
                m_command = New SqlCommand()
            End If
            m_connection = m_sql.SimpleConnectToDB(m_connection)

            m_command.Connection = m_connection
            ' Strips brackets from both ends of the name, doubles any inner ] and rewraps it, so
            ' "[Comment]" becomes [Comment] and a]b becomes [a]]b]. The value is always sent as a
            ' string parameter, and the server converts it to the column's type.
            m_command.CommandText = "Update CallCenterMessage Set [" & sFieldName.Trim("["c, "]"c).Replace("]", "]]") & "] = @Value Where MessageId = " & nMessageId.ToString()
            m_command.Parameters.Clear()
            m_command.Parameters.AddWithValue("@Value", sValue.ToString)

            m_command.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ' Summary:
    ' initialize clsCallCenterMassage
    ' get field or set field for spesial call in call center table
    Public Sub New()

        ' m_sql must exist before SaveComment or SetField run, because only GetMessageInfo creates
        ' it on demand.
        m_sql = New clsSQLConnection()

    End Sub

End Class
