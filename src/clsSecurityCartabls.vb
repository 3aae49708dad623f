' Manages security cartables: rows of the SecurityCartable table, the OfflineBlackList entries
' tied to each cartable, and the pipe-framed list of cartable IDs kept in a call-info table's
' SecurityCartablID column. The black-list and call-list methods each open their own connection
' through a new clsSQLConnection and close it in Finally. The cartable methods share m_sql,
' m_command and m_con, so the constructor must run before them and they all reuse one command
' object. Cartable names, comments and DTMF codes are written through SetUTF8 and read back
' through GetUTF8. Most database methods catch every exception and report failure as False or an
' empty string.
Imports NorvivexSecurityManager
Imports System.Data.SqlClient
Imports System.Drawing


Public Class clsSecurityCartabls

    ''' <summary>
    ''' Shared by the cartable methods: it is passed to SimpleConnectToDB and the result is stored
    ''' back, and readers opened with CloseConnection close it.
    ''' </summary>
    Private m_con As SqlConnection = Nothing
    Private m_sql As clsSQLConnection = Nothing
    ''' <summary>
    ''' One command reused by every shared-connection method, so each method sets CommandText, and
    ''' any method that adds parameters clears the old ones first.
    ''' </summary>
    Private m_command As SqlCommand = Nothing
    
    ''' <summary>
    ''' Adapter shared by the table overload of GetCardtabls and by GetDTMFDetections; both point
    ''' its SelectCommand at m_command.
    ''' </summary>
    Private m_da As New SqlDataAdapter
    ''' <summary>
    ''' Adds a black-list number to cartable iCartableId. iId is written as the user ID, not as a
    ''' row key. Both timestamps come from Now, formatted by the current culture and stored as text.
    ''' Returns True only when the insert runs without an exception.
    ''' </summary>
    Public Function AddInBL(ByVal iCartableId As Integer, ByVal chNum As String, ByVal chComment As String, ByVal iPercent As Integer, ByVal iId As Integer) As Boolean

        Dim pSql As New clsSQLConnection
        Dim pCmd As New SqlCommand("", pSql.SimpleConnectToDB)
        Try

            If pCmd.Connection Is Nothing Then Return ""
            pCmd.CommandText = "INSERT INTO [dbo].[OfflineBlackList] " & _
                                                       "([chNum] " & _
                                                      " ,[chDes] " & _
                                                       " ,[iUserId] " & _
                                                       " ,[chLastEditTime] " & _
                                                       " ,[chCreateTime] " & _
                                                       " ,[iPercent] " & _
                                                       " ,[iCartableId]) " & _
                                                 " VALUES ( " & _
                                                         " @chNum, " & _
                                                         " @chDes," & _
                                                         iId.ToString & ", '" & _
                                                         Now.ToString & "','" & _
                                                         Now.ToString & "'," & _
                                                         iPercent.ToString & "," & _
                                                         iCartableId.ToString & " ) "
            ' A Nothing number or comment is stored as an empty string rather than NULL.
            pCmd.Parameters.AddWithValue("@chNum", If(chNum, ""))
            pCmd.Parameters.AddWithValue("@chDes", If(chComment, ""))
            pCmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            ' Closes the per-call connection on every exit path, including the early return.
            If pCmd.Connection Is Nothing = False Then pCmd.Connection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Edits the black-list row whose key is iId, replacing the number, comment, percent and
    ''' editing user and stamping chLastEditTime, while chCreateTime is left as it was. The
    ''' affected-row count is not checked, so an iId that matches no row still returns True.
    ''' </summary>
    Public Function UpdateInBL(ByVal iId As Integer, ByVal chNum As String, ByVal chComment As String, ByVal iPercent As Integer, ByVal sUserId As String) As Boolean


        Dim pSql As New clsSQLConnection
        Dim pCmd As New SqlCommand("", pSql.SimpleConnectToDB)
        Try

            If pCmd.Connection Is Nothing Then Return ""
            pCmd.CommandText = "Update [dbo].[OfflineBlackList] Set " & _
                               "[chNum] = @chNum " & _
                              " ,[chDes] = @chDes " & _
                            " ,[iPercent] = " & iPercent.ToString & _
                                         " ,[iUserId] = @UserId " & _
                               " ,[chLastEditTime] = '" & Now.ToString() & "' " & _
                                " Where iId = " & iId.ToString()
            pCmd.Parameters.AddWithValue("@chNum", If(chNum, ""))
            pCmd.Parameters.AddWithValue("@chDes", If(chComment, ""))
            pCmd.Parameters.AddWithValue("@UserId", sUserId)
            pCmd.ExecuteNonQuery()
            
            Return True
        Catch ex As Exception
            Return False
        Finally
            If pCmd.Connection Is Nothing = False Then pCmd.Connection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes the black-list row with key iId; as with the update, True means only that the
    ''' statement ran.
    ''' </summary>
    Public Function RemoveInBL(ByVal iId As Integer) As Boolean
        Dim pSql As New clsSQLConnection
        Dim pCmd As New SqlCommand("", pSql.SimpleConnectToDB)
        Try
            If pCmd.Connection Is Nothing Then Return ""
            pCmd.CommandText = "Delete From [dbo].[OfflineBlackList] " & _
                               "Where iId = " & iId.ToString
            pCmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            If pCmd.Connection Is Nothing = False Then pCmd.Connection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reads the stored cartable list for one call from the named call-info table. Returns "|" when
    ''' the call has no row or a NULL list, and the stored string otherwise. Returns an empty string
    ''' when no connection is available or the query fails, so callers can tell an empty list from
    ''' an error.
    ''' </summary>
    Public Function GetLastCartableSetting(ByVal sCallId As String, ByVal strCallInfoTable As String) As String
        Dim pSql As New clsSQLConnection
        Dim pCmd As New SqlCommand("", pSql.SimpleConnectToDB)
        If pCmd.Connection Is Nothing Then Return ""
        pCmd.CommandText = "Select " & _
                            " SecurityCartablID " & _
                            "From " & strCallInfoTable & "  Where CallID = @CallID"
        pCmd.Parameters.AddWithValue("@CallID", sCallId.ToString())
        Dim dr As SqlDataReader = Nothing
        Try
            ' With CloseConnection, closing the reader also releases the connection; the Finally
            ' closes it directly as well.
            dr = pCmd.ExecuteReader(CommandBehavior.CloseConnection)
            Dim sCartabls As String = "|"
            If dr.HasRows = True Then
                ' Only the first row is read if several rows share the CallID.
                dr.Read()
                sCartabls = IIf(IsDBNull(dr("SecurityCartablID")) = True, "|", dr("SecurityCartablID"))
            End If
            Return sCartabls
        Catch ex As Exception
            Return ""
        Finally
            If pCmd.Connection Is Nothing = False Then pCmd.Connection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Writes a deduplicated cartable list for a call and logs the action. The new list replaces
    ''' the stored one outright instead of merging with it, so any cartable missing from sCartableID
    ''' is dropped from the call.
    ''' </summary>
    Public Function AddToCartable(ByVal sCallId As String, ByVal sCartableID As String, ByRef sUpdateID As String, ByVal strCallInfoTable As String) As Boolean
        Dim pSql As New clsSQLConnection
        ' Cleared first so that sUpdateID is empty on every failure path.
        sUpdateID = ""
        Dim pCmd As New SqlCommand("", pSql.SimpleConnectToDB)
        If pCmd.Connection Is Nothing Then Return False
        Dim sAllCartable As String = "|"
        If sAllCartable.Length = 0 Then Return False
        Dim arCartableID() As String = sCartableID.Split("|")
        ' Builds a pipe-framed list, skipping empty pieces and repeats. For example, "3|5|3|"
        ' splits into 3, 5, 3 and an empty string and gives "|3|5|"; an empty sCartableID gives
        ' "|".
        For i As Integer = 0 To arCartableID.Length - 1
            If arCartableID(i).Length > 0 AndAlso (sAllCartable.Contains("|" + arCartableID(i) + "|") = False) Then
                sAllCartable &= arCartableID(i) + "|"
            End If
        Next
        pCmd.CommandText = "Update " & strCallInfoTable & " " & _
                                        "set SecurityCartablID = @Cartabls " & _
                                        " Where CallID = @CallID"
        pCmd.Parameters.AddWithValue("@Cartabls", sAllCartable)
        pCmd.Parameters.AddWithValue("@CallID", sCallId.ToString())
        Try
            pCmd.ExecuteNonQuery()
            AddToCartable = True
            sUpdateID = sAllCartable
        Catch ex As Exception
            ' A failed update returns here after Finally closes the connection, so no log entry is
            ' written.
            Return False
        Finally
            pCmd.Connection.Close()
        End Try

        ' The log write runs only after a successful update, and its own failures are ignored so
        ' they cannot change the result.
        Try
            Dim cPlayed As New clsPlayedLog
            cPlayed.AddLog(0, sCallId, False, clsPlayedLog.CallInfoActionType.Cartable)
        Catch ex As Exception

        End Try
        Return True
    End Function
    ''' <summary>
    ''' Deletes a cartable after user confirmation, then deletes its black-list rows, then removes
    ''' its ID from every call's list in the named table. These are separate statements outside any
    ''' transaction, so a failure partway leaves the earlier deletes in place and returns False.
    ''' </summary>
    Public Function DeleteCartable(ByVal iID As String, ByVal strCallInfoTable As String) As Boolean
        Try
            m_con = m_sql.SimpleConnectToDB(m_con)
            m_command.Connection = m_con            

            If iID.Length > 0 Then
                ' A Yes/No message box asks for confirmation, and any answer but Yes returns False
                ' with nothing deleted.
                Dim res As MsgBoxResult = MsgBox("آیا برای پاک کردن این کارتابل مطمئن هستید؟", MsgBoxStyle.YesNo)
                If res <> MsgBoxResult.Yes Then Return False
                m_command.CommandText = "DELETE FROM SecurityCartable  WHERE ID = @ID"
                m_command.Parameters.Clear()
                m_command.Parameters.AddWithValue("@ID", iID)
            Else
                Return False
            End If
            m_command.ExecuteNonQuery()

            ' CInt normalizes the ID before it is spliced into the SQL text. A non-numeric ID
            ' throws here and returns False after the cartable row has already been deleted.
            iID = CInt(iID).ToString
            m_command.CommandText = "Delete From OfflineBlackList Where iCartableId = " & iID
            m_command.ExecuteNonQuery()

            ' Two statements run in one batch. The first sets to NULL any list shorter than four
            ' characters that contains the ID, such as "|7|" for ID 7. The second replaces "|ID|"
            ' with a single pipe in every non-empty list, so "|3|7|5|" becomes "|3|5|".
            m_command.CommandText = "update " & strCallInfoTable & "  Set securitycartablid = null  where len(securitycartablid) < 4 and   charindex('|" & iID & "|',securitycartablid) > 0  update " & strCallInfoTable & "  set securitycartablid = replace(securitycartablid,'|" & iID & "|' ,'|')  where  Len(securitycartablid) > 0 "
            m_command.ExecuteNonQuery()

        Catch ex As Exception
            Return False
        Finally
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Fills tb with the cartables visible to the late-bound object uc, clearing its earlier rows
    ''' first, so tb must not be Nothing. GetCartablAccessID must return a SQL condition, and an
    ''' empty one selects every cartable.
    ''' </summary>
    Public Function GetCartabls(ByRef tb As DataTable, ByRef uc As Object) As Boolean

        Try
            tb.Clear()

            Dim sCom As String = "SELECT CartableColor, CartableName, Comment, DTMFCode, Editable,ID FROM SecurityCartable "
            Dim sWhere As String = uc.GetCartablAccessID
            If sWhere.Length > 0 Then sCom += "Where " & sWhere

            m_con = m_sql.SimpleConnectToDB(m_con)
            m_command.Connection = m_con
            m_command.CommandText = sCom

            Dim da As New SqlDataAdapter
            da.SelectCommand = m_command

            da.Fill(tb)
            Return True

        Catch ex As Exception
            Return False

        End Try


    End Function
    ''' <summary>
    ''' Returns the cartables visible to uc as one string, each record ending in "~" and fields
    ''' separated by pipes: ID|Name|Color|Comment|, followed by the DTMF code when it is not NULL.
    ''' Name and comment are decoded with GetUTF8, while the DTMF code is appended as stored.
    ''' </summary>
    Public Function GetCardtabls(ByRef uc As Object) As String

        Dim sCom As String = "SELECT CartableColor, CartableName, Comment, DTMFCode, Editable,ID,Icon FROM SecurityCartable "
        Dim sWhere As String = uc.GetCartablAccessID
        If sWhere.Length > 0 Then sCom += "Where " & sWhere
        Dim dr As SqlDataReader = Nothing
        Dim strReturn As String = ""
        Try
            m_con = m_sql.SimpleConnectToDB(m_con)
            m_command.Connection = m_con
            m_command.CommandText = sCom

            dr = m_command.ExecuteReader(CommandBehavior.CloseConnection)

            Dim id As String = ""
            If dr.HasRows = True Then
                While dr.Read
                    Try
                        id = dr("ID").ToString
                        ' A row is dropped when uc's cartable list has an entry with the same ID
                        ' whose m_bRead is False. Rows with no matching entry, or with a readable
                        ' one, are kept. For example, entries {5, read} and {8, not read} keep
                        ' rows 5 and 9 and drop row 8.
                        Dim iCount As Integer = uc.m_UserInfo.arCartabls.Count - 1
                        For i As Integer = 0 To iCount
                            If Not id = uc.m_UserInfo.arCartabls(i).m_sId Then
                                Continue For
                            Else
                                If Not uc.m_UserInfo.arCartabls(i).m_bRead Then Continue While
                                Exit For
                            End If
                        Next

                        If IsDBNull(dr("DTMFCode")) Then
                            strReturn += dr("ID").ToString & "|" & GetUTF8(dr("CartableName")) & "|" & dr("CartableColor").ToString & "|" & IIf(IsDBNull(dr("Comment")), "", GetUTF8(dr("Comment"))) & "|~"
                        Else
                            strReturn += dr("ID").ToString & "|" & GetUTF8(dr("CartableName")) & "|" & dr("CartableColor").ToString & "|" & IIf(IsDBNull(dr("Comment")), "", GetUTF8(dr("Comment"))) & "|" + dr("DTMFCode") + "~"
                        End If

                    Catch ex As Exception
                        ' A row that fails to format, such as one with a NULL name, is skipped and
                        ' the read goes on.
                        Continue While
                    End Try
                End While
            End If

            dr.Close()
        Catch ex As Exception
            ' On a failure, the records gathered so far are returned.
            Return strReturn

        Finally
            If dr Is Nothing = False Then If dr.IsClosed = False Then dr.Close()
        End Try
        Return strReturn
    End Function
    ''' <summary>
    ''' Fills tb with the cartables visible to uc, creating tb when it is Nothing. Unlike
    ''' GetCartabls it does not clear tb, so repeated calls append rows. It swallows errors and its
    ''' result string is always empty.
    ''' </summary>
    Public Function GetCardtabls(ByRef tb As DataTable, ByRef uc As Object) As String

        Dim sCom As String = "SELECT CartableColor, CartableName, Comment, DTMFCode, Editable,ID FROM SecurityCartable "
        Dim sWhere As String = uc.GetCartablAccessID
        If sWhere.Length > 0 Then sCom += "Where " & sWhere


        Dim strReturn As String = ""
        Try
            m_con = m_sql.SimpleConnectToDB(m_con)
            m_command.Connection = m_con
            m_command.CommandText = sCom

            m_da.SelectCommand = m_command

            If tb Is Nothing Then tb = New DataTable

            m_da.Fill(tb)

        Catch ex As Exception

        Finally

        End Try
        Return strReturn
    End Function
    ''' <summary>
    ''' Parses a hex color, with or without "#", as a full ARGB value whose top byte is alpha.
    ''' "#FFFF0000" gives opaque red, while six digits such as "FF0000" leave alpha at 0. Text that
    ''' does not parse, and Nothing, return Black.
    ''' </summary>
    Public Shared Function GetColor(ByVal sColor As String) As Color
        Try
            sColor = sColor.Replace("#", "")
            Return Color.FromArgb(Integer.Parse(sColor, System.Globalization.NumberStyles.HexNumber))
        Catch ex As Exception
            Return Color.Black
        End Try
    End Function
    ''' <summary>
    ''' Fills tb with one cartable's black-list rows after clearing it. The number, time and percent
    ''' columns carry display captions as aliases, while iId and iCartableId keep their column
    ''' names.
    ''' </summary>
    Public Function GetDTMFDetections(ByRef tb As DataTable, ByVal iCartableId As Integer) As Boolean
       
        Try
            m_con = m_sql.SimpleConnectToDB(m_con)
            m_command.Connection = m_con
            m_command.CommandText = " SELECT [iId] " & _
                " ,[iCartableId] " & _
                " ,[chNum] as 'شماره تلفن' " & _
                " ,[chLastEditTime] as 'زمان ویرایش' " & _
                " ,[chCreateTime] as 'زمان ایجاد' " & _
                ",[iPercent] as 'در صد شباهت' " & _
                "FROM " & _
                " [dbo].[OfflineBlackList] " & _
                "Where iCartableId = " & iCartableId.ToString

            m_da.SelectCommand = m_command

            If tb Is Nothing Then tb = New DataTable
            tb.Clear()
            m_da.Fill(tb)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns one cartable as "ID|Name|Color|Comment|", with name and comment decoded by GetUTF8.
    ''' The variable named DTMF holds the comment, and the DTMF code is not part of the result.
    ''' Nothing, an unknown ID or a query error gives an empty string.
    ''' </summary>
    Public Function GetOneCartable(ByVal iId As String) As String


        If iId Is Nothing Then Return ""

        Dim dr As SqlDataReader = Nothing
        Dim strReturn As String = ""
        Try
            m_con = m_sql.SimpleConnectToDB(m_con)
            m_command.Connection = m_con
            m_command.CommandText = "SELECT CartableColor, CartableName, Comment, DTMFCode, Editable,ID FROM SecurityCartable WHERE ID = @ID"
            m_command.Parameters.Clear()
            m_command.Parameters.AddWithValue("@ID", iId)

            dr = m_command.ExecuteReader(CommandBehavior.CloseConnection)

            Dim id As String = ""
            Dim Comment As String = ""
            Dim DTMF As String = ""
            If dr.HasRows = True Then
                While dr.Read
                    Try
                        id = dr("ID").ToString
                        If IsDBNull(dr("Comment")) Then
                            DTMF = ""
                        Else
                            DTMF = GetUTF8(dr("Comment"))
                        End If
                        strReturn += dr("ID").ToString & "|" & GetUTF8(dr("CartableName")) & "|" & dr("CartableColor").ToString & "|" & DTMF & "|"
                    Catch ex As Exception
                        Continue While
                    End Try
                End While
            End If

            dr.Close()
        Catch ex As Exception
            Return ""

        Finally
            If dr Is Nothing = False Then If dr.IsClosed = False Then dr.Close()
        End Try
        Return strReturn
    End Function
    ''' <summary>
    ''' Stores or clears a cartable's icon. Nothing sets Icon to NULL. A stream shorter than five
    ''' bytes counts as no change and returns True. Otherwise the stream's whole content, read with
    ''' ToArray, is written as an image parameter.
    ''' </summary>
    Private Function SetIcon(ByRef memImage As System.IO.MemoryStream, ByVal iId As String)
        Try
            m_con = m_sql.SimpleConnectToDB(m_con)
            m_command.Connection = m_con
            m_command.Parameters.Clear()
            If Not memImage Is Nothing Then
                If memImage.Length < 5 Then Return True
                m_command.CommandText = "Update SecurityCartable Set Icon = @IconMem Where Id = @Id"
                m_command.Parameters.AddWithValue("@Id", iId.ToString)

                Dim sqlParam As New SqlClient.SqlParameter("@IconMem", SqlDbType.Image)
                sqlParam.Value = memImage.ToArray
                m_command.Parameters.Add(sqlParam)
                m_command.ExecuteNonQuery()
            Else
                m_command.CommandText = "Update SecurityCartable Set Icon = Null Where Id = @Id"
                m_command.Parameters.AddWithValue("@Id", iId.ToString)
                m_command.ExecuteNonQuery()
            End If


            Return True


        Catch ex As Exception
            Return False

        End Try

    End Function
    ''' <summary>
    ''' Updates cartable iId when iId is non-empty; otherwise inserts a new editable cartable and
    ''' returns its ID through iId. Name, comment and DTMF code pass through SetUTF8, while the
    ''' color is stored as given, with Nothing becoming an empty string.
    ''' </summary>
    Public Function AddOrEditOneCartable(ByRef iId As String, ByVal sCartableName As String, ByVal sDTMFCode As String, ByVal sColor As String, ByVal sComment As String) As Boolean
        Try
            m_con = m_sql.SimpleConnectToDB(m_con)
            m_command.Connection = m_con

            If iId.Length > 0 Then
                m_command.CommandText = "UPDATE SecurityCartable SET " & _
                    "CartableColor = @Color, " & _
                    "CartableName = @Name, " & _
                    "Comment = @Comment, " & _
                    "DTMFCode = @DTMF WHERE ID = @ID"
                m_command.Parameters.Clear()
                m_command.Parameters.AddWithValue("@Color", If(sColor, ""))
                m_command.Parameters.AddWithValue("@Name", SetUTF8(sCartableName))
                m_command.Parameters.AddWithValue("@Comment", SetUTF8(sComment))
                m_command.Parameters.AddWithValue("@DTMF", SetUTF8(sDTMFCode))
                m_command.Parameters.AddWithValue("@ID", iId)

                m_command.ExecuteNonQuery()
                Return True
            End If

            m_command.CommandText = "INSERT INTO SecurityCartable " & _
                " ([CartableName], [CartableColor], [DTMFCode], [Comment], [Editable]) " & _
                " VALUES( @Name , " & _
                "@Color , " & _
                "@DTMF , " & _
                "@Comment , 1 )"
            m_command.Parameters.Clear()
            m_command.Parameters.AddWithValue("@Name", SetUTF8(sCartableName))
            m_command.Parameters.AddWithValue("@Color", If(sColor, ""))
            m_command.Parameters.AddWithValue("@DTMF", SetUTF8(sDTMFCode))
            m_command.Parameters.AddWithValue("@Comment", SetUTF8(sComment))

            m_command.ExecuteNonQuery()
            ' The new ID is taken as the largest ID in the table after the insert.
            m_command.CommandText = "Select MAX(ID) as m FROM SecurityCartable"

            Dim all As Object = m_command.ExecuteScalar
            ' MAX over an empty table yields NULL, which returns False.
            If Not IsDBNull(all) Then
                iId = all.ToString
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False


        End Try

    End Function
    '-------------------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------------------
    Sub New()
        ' m_con stays Nothing until the first SimpleConnectToDB(m_con) call.
        m_sql = New clsSQLConnection
        m_command = New SqlCommand
    End Sub
    ''' <summary>
    ''' Reverses SetUTF8: each character goes back to its single byte in code page 1256 (Windows
    ''' Arabic), and the bytes are read as UTF-8. ASCII text passes through unchanged.
    ''' </summary>
    Function GetUTF8(ByVal sText As String) As String
        Dim bytes() As Byte
        bytes = System.Text.Encoding.GetEncoding(1256).GetBytes(sText)
        Return System.Text.Encoding.UTF8.GetString(bytes)
    End Function
    ''' <summary>
    ''' Encodes the text as UTF-8 and reads each byte as one code page 1256 character, so each
    ''' non-ASCII character becomes two or more stored characters; GetUTF8 undoes this.
    ''' </summary>
    Function SetUTF8(ByVal sText As String) As String
        Dim bytes() As Byte
        bytes = System.Text.UTF8Encoding.UTF8.GetBytes(sText)
        Return System.Text.Encoding.GetEncoding(1256).GetString(bytes)
    End Function
End Class
