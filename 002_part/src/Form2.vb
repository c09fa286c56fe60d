Imports System
Imports System.Data.SqlClient
Public Class Form2

    Dim login_sw As Integer

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        'cancel
        Form1.ReturnDialog = False
        Me.Hide()
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        'ログイン認証処理
        Dim sql_txt As String

        sql_txt = "Select * FROM m_user "
        sql_txt = sql_txt & " INNER JOIN tbl_group ON m_user.user_no = tbl_group.user_no "
        ' Only users with u_check = 0 and group_no 'ZZZ' can sign in.
        sql_txt = sql_txt & " WHERE u_check = 0 AND group_no = 'ZZZ' "
        sql_txt = sql_txt & " AND login_name = @login_name "
        sql_txt = sql_txt & " AND login_password = @login_password "

        Dim cmd As SqlCommand = Cn.CreateCommand()

        cmd.CommandText = sql_txt
        cmd.Parameters.AddWithValue("@login_name", TextBox1.Text)
        ' The password is encoded with EC_password before the comparison, so login_password
        ' matches only the encoded form.
        cmd.Parameters.AddWithValue("@login_password", EC_password(TextBox2.Text, "a1b2c3d4e5f6g7"))
        Dim r As SqlDataReader
        r = cmd.ExecuteReader()
        cmd.Dispose()

        ' No matching row means a failed sign-in. On the third failure the dialog closes with
        ' ReturnDialog False.
        If r.Read = False Then
            r.Close()
            Form1.ReturnDialog = False
            MessageBox.Show("管理者ユーザでは、ありません。" & vbCrLf & "ユーザ名・パスワードが違います。", "ログイン認証")
            login_sw = login_sw + 1
            If login_sw = 3 Then
                Form1.ReturnDialog = False
                Me.Hide()
            End If
        Else
            Form1.ReturnDialog = True
            r.Close()
            Me.Hide()
        End If
    End Sub

    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        TextBox1.Text = ""
        TextBox2.Text = ""
        login_sw = 0
        ' Closing the window any other way leaves ReturnDialog False.
        Form1.ReturnDialog = False
    End Sub
End Class
