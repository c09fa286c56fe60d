Imports System.Data.SqlClient
Module Module3
    ''' <summary>
    ''' Takes the login name from field 1 and the password from field 2, then runs two lookups: the
    ''' first fills user_no from a matching row with u_check = 0, the second sets the flag to 1 when
    ''' the same credentials also join to a tbl_group row of group ZZZ. The reply is user_no?flag,
    ''' so unknown credentials give ?0 and a matched member of that group gives, for example, 12?1.
    ''' </summary>
    Public Function RetLOGIN(kdat As String) As String
        Dim Sql As String
        Sql = "Select * FROM m_user "
        Sql = Sql & " WHERE u_check = 0 "
        Sql = Sql & " AND login_name = @login_name "
        Sql = Sql & " AND login_password = @login_password "
        Dim sCmd As SqlCommand = Module1.Cn.CreateCommand
        Dim sdr As SqlDataReader
        sCmd.CommandText = Sql
        sCmd.Parameters.AddWithValue("@login_name", GetItemStreamText(kdat, 1))
        sCmd.Parameters.AddWithValue("@login_password", GetItemStreamText(kdat, 2))
        sdr = sCmd.ExecuteReader
        ' The command is disposed right after ExecuteReader; the reader stays usable and is closed
        ' in both branches before Cn runs the next command.
        sCmd.Dispose()
        Dim login_user_no As String
        Dim login_admin As String

        If sdr.Read = False Then
            login_user_no = ""
            sdr.Close()
        Else
            ' Only the first matching row is read, so duplicate credential rows are ignored.
            login_user_no = sdr.Item("user_no").ToString
            sdr.Close()
        End If

        Sql = "Select * FROM m_user "
        Sql = Sql & " INNER JOIN tbl_group ON m_user.user_no = tbl_group.user_no "
        Sql = Sql & " WHERE u_check = 0 AND group_no = 'ZZZ' "
        Sql = Sql & " AND login_name = @login_name "
        Sql = Sql & " AND login_password = @login_password "
        Dim sCmd2 As SqlCommand = Module1.Cn.CreateCommand
        sCmd2.CommandText = Sql
        sCmd2.Parameters.AddWithValue("@login_name", GetItemStreamText(kdat, 1))
        sCmd2.Parameters.AddWithValue("@login_password", GetItemStreamText(kdat, 2))
        sdr = sCmd2.ExecuteReader
        sCmd2.Dispose()

        If sdr.Read = False Then
            login_admin = "0"
            sdr.Close()
        Else
            login_admin = "1"
            sdr.Close()
        End If
        RetLOGIN = login_user_no & "?" & login_admin

    End Function
    ''' <summary>
    ''' Lists groups: when field 2 is 0 only groups that tbl_group links to the user in field 1,
    ''' otherwise every m_group row. The synthetic 000 entry always comes first, which is why cont
    ''' starts at 1, so two groups give 3?000,label,G1,Name1,G2,Name2.
    ''' </summary>
    Public Function RetFOLDERGP(kdat As String) As String
        Dim cmd As SqlCommand = Cn.CreateCommand
        Dim Sql As String
        Sql = "SELECT m_group.group_no,m_group.group_name "
        Sql = Sql & " FROM m_group "
        If GetItemStreamText(kdat, 2) = "0" Then
            Sql = Sql & " LEFT JOIN tbl_group ON m_group.group_no = tbl_group.group_no "
            ' The WHERE on user_no drops group rows with no tbl_group match, so this LEFT JOIN
            ' behaves as an inner join.
            Sql = Sql & " WHERE user_no = @user_no"
            ' The parameter is added only in this branch because only this branch's SQL contains
            ' the placeholder.
            cmd.Parameters.AddWithValue("@user_no", GetItemStreamText(kdat, 1))
        End If
        cmd.CommandText = Sql
        Dim sdr As SqlDataReader
        sdr = cmd.ExecuteReader
        cmd.Dispose()
        Dim dat As String
        Dim cont As Long = 1
        dat = "?" & "000" & "," & "全ユーザ"
        While (sdr.Read())

            cont = cont + 1

            dat = dat & "," & sdr.Item("group_no").ToString & "," & sdr.Item("group_name").ToString

        End While
        sdr.Close()
        RetFOLDERGP = cont & dat
    End Function
    ''' <summary>
    ''' Field 2 is the parent folder number. For -1 it returns the single root entry, inserting
    ''' folder 0 named ROOT in group 000 when no root row exists; otherwise it returns that parent's
    ''' children. Each entry is five comma-terminated values
    ''' folder_no,folder_name,group_no,group_name,del_flag, and the reply is parent?count?entries,
    ''' e.g. -1?1?0,ROOT,000,label,0,.
    ''' </summary>
    Public Function RetFOLDERNODE(kdat As String) As String
        Dim cont As Long = 0
        Dim dat As String

        If GetItemStreamText(kdat, 2) = "-1" Then
            Dim cmd As SqlCommand = Cn.CreateCommand
            cmd.CommandText = "SELECT * FROM m_folder_info WHERE p_folder_no = -1 "
            Dim sdr As SqlDataReader
            sdr = cmd.ExecuteReader
            cmd.Dispose()
            If sdr.Read Then
                ' The root entry always reports group 000 and del_flag 0, whatever the stored row
                ' holds.
                dat = "-1" & "?" & "1" & "?" & sdr.Item("folder_no").ToString & "," & sdr.Item("folder_name").ToString & "," & "000" & "," & "全ユーザ" & "," & "0" & ","
            Else
                ' The reply is built before the insert and describes the row about to be written,
                ' folder_no 0.
                dat = "-1" & "?" & "1" & "?" & "0" & "," & "ROOT" & "," & "000" & "," & "全ユーザ" & "," & "0" & ","
                sdr.Close()

                cmd.ExecuteNonQuery()
                cmd.CommandText = "INSERT INTO m_folder_info(folder_no,p_folder_no,folder_name,group_no,del_flag) VALUES (0,-1,N'ROOT','000',0)"
                cmd.ExecuteNonQuery()
                cmd.Dispose()


            End If
            sdr.Close()
        Else

            Dim cmd As SqlCommand = Cn.CreateCommand
            Dim Sql As String
            Sql = "SELECT folder_no,folder_name,m_folder_info.group_no,m_group.group_name,del_flag "
            Sql = Sql & " FROM m_folder_info "
            Sql = Sql & " LEFT JOIN m_group ON m_folder_info.group_no = m_group.group_no "

            ' Field 3 equal to 0 selects the restricted view; any other value returns every child,
            ' deleted ones included.
            If GetItemStreamText(kdat, 3) = "0" Then
                Sql = Sql & " LEFT JOIN tbl_group ON m_folder_info.group_no = tbl_group.group_no "
            End If


            Sql = Sql & " WHERE p_folder_no = @p_folder_no"


            ' AND binds tighter than OR, so the restricted filter reads (parent matches AND
            ' folder's group has the user AND not deleted) OR (parent matches AND group 000 AND
            ' not deleted).
            If GetItemStreamText(kdat, 3) = "0" Then
                Sql = Sql & " AND   user_no = @user_no"

                Sql = Sql & " AND   m_folder_info.del_flag = 0"
                Sql = Sql & " OR    m_folder_info.p_folder_no = @p_folder_no"
                Sql = Sql & " AND   m_folder_info.group_no = '000'"
                Sql = Sql & " AND   m_folder_info.del_flag = 0"
            End If
            cmd.CommandText = Sql
            cmd.Parameters.AddWithValue("@p_folder_no", GetItemStreamText(kdat, 2))
            cmd.Parameters.AddWithValue("@user_no", GetItemStreamText(kdat, 1))
            Dim sdr As SqlDataReader
            sdr = cmd.ExecuteReader
            cmd.Dispose()
            dat = ""
            cont = 0
            While (sdr.Read())
                cont = cont + 1
                dat = dat & sdr.Item("folder_no").ToString & "," & sdr.Item("folder_name").ToString & ","

                ' Group 000 rows get the same fixed label used by the root and group-list replies
                ' instead of the joined group_name.
                If sdr.Item("group_no").ToString = "000" Then
                    dat = dat & "000" & "," & "全ユーザ" & ","
                Else
                    dat = dat & sdr.Item("group_no").ToString & "," & sdr.Item("group_name").ToString & ","
                End If

                dat = dat & sdr.Item("del_flag").ToString & ","

            End While
            sdr.Close()

            dat = GetItemStreamText(kdat, 2) & "?" & cont & "?" & dat

        End If

        RetFOLDERNODE = dat

    End Function
    ''' <summary>
    ''' Lists the file versions in folder field 1; when the first character of field 2 is 0 only
    ''' rows with del_flag 0 are kept. Rows come in file_no order with the newest version first,
    ''' each as seven comma-terminated values
    ''' file_no,file_ver,file_org,file_view,sakusei,del_flag,size, and the reply is
    ''' folder?count?values.
    ''' </summary>
    Public Function RetFILE(kdat As String) As String
        Dim cmd As SqlCommand = Cn.CreateCommand
        Dim Sql As String
        Dim dat As String
        Sql = "SELECT file_no,file_ver,file_view,file_org,sakusei,m_file_info.del_flag,size "
        Sql = Sql & " FROM m_file_info "
        Sql = Sql & " WHERE folder_no = @folder_no"
        cmd.Parameters.AddWithValue("@folder_no", GetItemStreamText(kdat, 1))

        ' An empty field 2 makes Substring throw, and this function has no Try, so the exception
        ' reaches the caller.
        If GetItemStreamText(kdat, 2).Substring(0, 1) = "0" Then
            Sql = Sql & " AND m_file_info.del_flag = 0 "
        End If
        Sql = Sql & " ORDER BY file_no, file_ver DESC"
        cmd.CommandText = Sql
        Dim sdr As SqlDataReader
        sdr = cmd.ExecuteReader
        cmd.Dispose()
        dat = ""
        Dim cont As Long = 0
        While (sdr.Read())
            cont = cont + 1
            dat = dat & sdr.Item("file_no").ToString & ","
            dat = dat & sdr.Item("file_ver").ToString & ","
            dat = dat & sdr.Item("file_org").ToString & ","
            dat = dat & sdr.Item("file_view").ToString & ","
            dat = dat & sdr.Item("sakusei").ToString & ","
            dat = dat & sdr.Item("del_flag").ToString & ","
            dat = dat & sdr.Item("size").ToString & ","

        End While
        sdr.Close()
        RetFILE = GetItemStreamText(kdat, 1) & "?" & cont & "?" & dat

    End Function

    ''' <summary>
    ''' Moves one version out of its folder by setting folder_no to -2 instead of deleting the row;
    ''' RetSEARACH skips folder -2. A non-numeric field 1 or 2 fails the Long conversion and yields
    ''' NG, while zero matched rows still yields OK.
    ''' </summary>
    Public Function RetDELFILE(kdat As String) As String
        RetDELFILE = "OK"
        Try
            Dim file_no As Long = GetItemStreamText(kdat, 1)
            Dim file_ver As Long = GetItemStreamText(kdat, 2)

            Dim cmd As SqlCommand = Cn.CreateCommand

            ' file_no and file_ver are already Long here, so only their numeric text is
            ' concatenated into the statement.
            cmd.CommandText = "UPDATE  m_file_info SET  folder_no = -2 " &
                " WHERE file_no = " & file_no & " AND   file_ver = " & file_ver

            cmd.ExecuteNonQuery()
            cmd.Dispose()
        Catch ex As Exception
            RetDELFILE = "NG"
        End Try

    End Function

    ''' <summary>
    ''' Field 3 holds file_view,del_flag; only the first two comma parts are used, and fewer than
    ''' two throws inside the Try and yields NG.
    ''' </summary>
    Public Function RetUPDATEFILE(kdat As String) As String
        RetUPDATEFILE = "OK"
        Try
            Dim file_no As Long = GetItemStreamText(kdat, 1)
            Dim file_ver As Long = GetItemStreamText(kdat, 2)
            Dim adat() As String = GetItemStreamText(kdat, 3).Split(",")
            Dim file_view As String = adat(0)
            Dim del_flag As String = adat(1)

            Dim cmd As SqlCommand = Cn.CreateCommand
            cmd.CommandText = "UPDATE  m_file_info SET  file_view = @file_view" &
                ", del_flag = @del_flag" &
                " WHERE file_no = " & file_no & " AND   file_ver = " & file_ver
            cmd.Parameters.AddWithValue("@file_view", file_view)
            cmd.Parameters.AddWithValue("@del_flag", del_flag)

            cmd.ExecuteNonQuery()
            cmd.Dispose()
        Catch ex As Exception
            RetUPDATEFILE = "NG"
        End Try

    End Function

    Public Function RetDELNODE(kdat As String) As String
        RetDELNODE = "OK"
        Try
            Dim cmd As SqlCommand = Cn.CreateCommand
            cmd.Parameters.AddWithValue("@folder_no", GetItemStreamText(kdat, 1))
            cmd.CommandText = "DELETE FROM m_folder_info  WHERE folder_no = @folder_no"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "UPDATE  m_file_info SET  folder_no = -2 " &
                      " WHERE folder_no = @folder_no"
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        Catch ex As Exception
            RetDELNODE = "NG"
        End Try

    End Function

    ''' <summary>
    ''' Field 1 is the folder number and field 2 holds name,group_no,del_flag; fewer than three
    ''' comma parts throws and yields NG.
    ''' </summary>
    Public Function RetUPDATENODE(kdat As String) As String
        RetUPDATENODE = "OK"
        Try

            Dim adat() As String = GetItemStreamText(kdat, 2).Split(",")
            Dim folder_name As String = adat(0)
            Dim group_no As String = adat(1)
            Dim del_flag As String = adat(2)

            Dim cmd As SqlCommand = Cn.CreateCommand
            cmd.CommandText = "UPDATE  m_folder_info SET  folder_name = @folder_name" &
                    ", group_no = @group_no" &
                    ", del_flag = @del_flag" &
                    " WHERE folder_no = @folder_no"
            cmd.Parameters.AddWithValue("@folder_name", folder_name)
            cmd.Parameters.AddWithValue("@group_no", group_no)
            cmd.Parameters.AddWithValue("@del_flag", del_flag)
            cmd.Parameters.AddWithValue("@folder_no", GetItemStreamText(kdat, 1))
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        Catch ex As Exception
            RetUPDATENODE = "NG"
        End Try

    End Function

    ''' <summary>
    ''' The new number is the highest existing folder_no plus one, or 1 on an empty table, so
    ''' numbers 0 and 7 give 8. The reply is OK?number or NG?number; the number is set before the
    ''' INSERT, so a failed insert still reports it, and it stays empty if the SELECT fails.
    ''' </summary>
    Public Function RetADDNODE(kdat As String) As String
        '----------------------------------------------------------------------
        'フォルダー新規追加
        '----------------------------------------------------------------------
        Dim get_folder_no As String
        get_folder_no = ""

        RetADDNODE = "OK"  '戻り値　OK/NG

        Try
            Dim cmd As SqlCommand = Cn.CreateCommand
            cmd.CommandText = "SELECT * FROM m_folder_info ORDER BY folder_no DESC"
            Dim sdr As SqlDataReader
            sdr = cmd.ExecuteReader
            cmd.Dispose()
            Dim gno As Long
            If sdr.Read Then
                ' Only the first row of the descending sort is read, which holds the largest
                ' folder_no.
                gno = sdr.Item("folder_no")
                gno = gno + 1
            Else
                gno = 1
            End If
            sdr.Close()

            get_folder_no = gno.ToString
            cmd.ExecuteNonQuery()
            ' get_folder_no comes from a Long, so only digits are concatenated; the parent from
            ' field 1 and the group from field 2 go in as parameters.
            cmd.CommandText = "INSERT INTO m_folder_info(folder_no,p_folder_no,folder_name,group_no,del_flag) VALUES (" &
                    get_folder_no & "," &
                    "@p_folder_no" & "," &
                    "N'新しいファルダ',@group_no,0)"
            cmd.Parameters.AddWithValue("@p_folder_no", GetItemStreamText(kdat, 1))
            cmd.Parameters.AddWithValue("@group_no", GetItemStreamText(kdat, 2))
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        Catch ex As Exception
            RetADDNODE = "NG"
        End Try

        Return RetADDNODE & "?" & get_folder_no

    End Function

    ''' <summary>
    ''' Returns OK?name,group_name,del_flag for folder field 1, using the same fixed label as group
    ''' 000 when the LEFT JOIN finds no group. When no row matches, the reader is closed and the
    ''' Item reads throw, so the Catch returns NG?NG, as it does for any other failure.
    ''' </summary>
    Public Function RetINFONODE(kdat As String) As String
        '----------------------------------------------------------------------
        'フォルダー情報取得
        '----------------------------------------------------------------------

        RetINFONODE = ""

        Try
            Dim cmd As SqlCommand = Cn.CreateCommand
            Dim Sql As String
            Sql = "SELECT folder_name, m_group.group_name, del_flag "
            Sql = Sql & " FROM m_folder_info "
            Sql = Sql & " LEFT JOIN m_group ON m_folder_info.group_no = m_group.group_no "
            Sql = Sql & " WHERE folder_no = @folder_no"
            cmd.CommandText = Sql
            cmd.Parameters.AddWithValue("@folder_no", GetItemStreamText(kdat, 1))
            Dim sdr As SqlDataReader
            sdr = cmd.ExecuteReader
            cmd.Dispose()

            Dim folder_name As String
            Dim group_name As String
            Dim del_flag As String

            If Not sdr.Read() Then sdr.Close()
            folder_name = sdr.Item("folder_name").ToString
            group_name = sdr.Item("group_name").ToString
            del_flag = sdr.Item("del_flag").ToString
            If group_name = "" Then
                group_name = "全ユーザ"
            End If
            sdr.Close()
            RetINFONODE = "OK?" & folder_name & "," & group_name & "," & del_flag


        Catch ex As Exception
            RetINFONODE = "NG?NG"
        End Try

    End Function

    ''' <summary>
    ''' Searches file versions outside folder -2. Field 1 is user_no, field 2 a substring of
    ''' file_view, field 3 a substring of file_org, field 4 a sakusei prefix where ____/__/__ means
    ''' no date filter, and a field 5 starting with 0 restricts results. Empty text fields skip
    ''' their filter, and the reply is count?values in RetFILE's seven-value layout.
    ''' </summary>
    Public Function RetSEARACH(kdat As String) As String
        Dim cmd As SqlCommand = Cn.CreateCommand
        Dim Sql As String
        Dim dat As String
        ' DISTINCT collapses the duplicates the tbl_group join produces when a folder's group has
        ' several members.
        Sql = "SELECT distinct file_no, file_ver,file_view,file_org,m_file_info.del_flag,sakusei,size "
        Sql = Sql & " FROM m_file_info "
        Sql = Sql & " INNER JOIN m_folder_info ON m_file_info.folder_no = m_folder_info.folder_no "
        Sql = Sql & " LEFT  JOIN tbl_group ON m_folder_info.group_no = tbl_group.group_no "
        Sql = Sql & " WHERE m_file_info.folder_no != -2 "

        ' In the restricted case the first alternative covers only folders of group 000.
        If GetItemStreamText(kdat, 5).Substring(0, 1) = "0" Then
            Sql = Sql & " AND m_folder_info.group_no = '000' "
        End If

        If GetItemStreamText(kdat, 2) <> "" Then
            Sql = Sql & " AND file_view LIKE '%' + @file_view + '%'"
        End If

        If GetItemStreamText(kdat, 3) <> "" Then
            Sql = Sql & " AND file_org  LIKE '%' + @file_org + '%'"
        End If

        ' Any value other than the mask matches as a prefix, so a partial value matches every
        ' sakusei that starts with it.
        If GetItemStreamText(kdat, 4) <> "____/__/__" Then
            Sql = Sql & " AND sakusei   LIKE @sakusei + '%'"
        End If

        ' AND binds tighter than OR, so every filter is repeated for the second alternative, which
        ' covers folders of other groups that tbl_group links to user field 1; without the
        ' repetition the text and date filters would apply only to the group 000 alternative.
        If GetItemStreamText(kdat, 5).Substring(0, 1) = "0" Then
            Sql = Sql & " OR  m_file_info.folder_no != -2 "
            Sql = Sql & " AND m_folder_info.group_no != '000' "
            Sql = Sql & " AND tbl_group.user_no = @user_no "

            If GetItemStreamText(kdat, 2) <> "" Then
                Sql = Sql & " AND file_view LIKE '%' + @file_view + '%'"
            End If

            If GetItemStreamText(kdat, 3) <> "" Then
                Sql = Sql & " AND file_org  LIKE '%' + @file_org + '%'"
            End If

            If GetItemStreamText(kdat, 4) <> "____/__/__" Then
                Sql = Sql & " AND sakusei   LIKE @sakusei + '%'"
            End If
        End If
        Sql = Sql & " ORDER BY file_no, file_ver DESC"
        cmd.CommandText = Sql
        cmd.Parameters.AddWithValue("@user_no", GetItemStreamText(kdat, 1))
        cmd.Parameters.AddWithValue("@file_view", GetItemStreamText(kdat, 2))
        cmd.Parameters.AddWithValue("@file_org", GetItemStreamText(kdat, 3))
        cmd.Parameters.AddWithValue("@sakusei", GetItemStreamText(kdat, 4))
        Dim sdr As SqlDataReader
        sdr = cmd.ExecuteReader
        cmd.Dispose()
        dat = ""
        Dim cont As Long = 0
        While (sdr.Read())
            cont = cont + 1
            dat = dat & sdr.Item("file_no").ToString & ","
            dat = dat & sdr.Item("file_ver").ToString & ","
            dat = dat & sdr.Item("file_org").ToString & ","
            dat = dat & sdr.Item("file_view").ToString & ","
            dat = dat & sdr.Item("sakusei").ToString & ","
            dat = dat & sdr.Item("del_flag").ToString & ","
            dat = dat & sdr.Item("size").ToString & ","

            ' Reading stops at the 1000th row, so cont reports the rows returned, not the total
            ' number that matched.
            If cont >= 1000 Then
                Exit While
            End If

        End While
        sdr.Close()
        RetSEARACH = cont & "?" & dat
    End Function

End Module
