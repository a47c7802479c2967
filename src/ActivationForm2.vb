' Builds a device ID from the first baseboard serial number that WMI reports, and treats a key as
' valid when it equals Func.EncryptString of that ID with a fixed string. On load, the form reads
' any key already stored under the current user's registry and reports activation if it still
' matches. The login button checks the typed key the same way and stores it on success. Each use
' of SystemSerialNumber runs the WMI query again.
Imports System.Management
Imports Microsoft.Win32
Public Class ActivationForm2

    Private Declare Function SetWindowRgn Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal hRgn As IntPtr, ByVal bRedraw As Boolean) As Integer
    Private Declare Function CreateRoundRectRgn Lib "gdi32.dll" (ByVal nLeftRect As Integer, ByVal nTopRect As Integer, ByVal nRightRect As Integer, ByVal nBottomRect As Integer, ByVal nWidthEllipse As Integer, ByVal nHeightEllipse As Integer) As IntPtr

    Private Sub Login_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Dim c As Integer = 50
        ' The corner ellipse is 50 pixels and the region uses the size at load time, so a later
        ' resize keeps the old shape.
        Dim rgn As IntPtr = CreateRoundRectRgn(0, 0, Me.Width, Me.Height, c, c)
        SetWindowRgn(Me.Handle, rgn, True)

        ' From here on, errors skip to the next statement, so a registry or WMI failure leaves the
        ' text boxes as they are instead of ending the load.
        On Error Resume Next

        ' Opened read-only; this gives Nothing when the key doesn't exist yet, so the check is
        ' skipped.
        Dim dialog As Microsoft.Win32.RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\MyAppzbb2", False)

        If Not dialog Is Nothing Then
            Dim ds As Object = dialog.GetValue("LoginKey")
            If Not ds Is Nothing Then
                Dim expectedKey As String = Func.EncryptString(SystemSerialNumber, "ACTIVATION_SECRET_PLACEHOLDER")
                If String.Equals(expectedKey, ds.ToString) Then
                    TxtKey.Text = ds.ToString
                    MsgBox("البرنامج مفعل", 64, "تفعيل")
                End If
            End If
        End If
        TxtDeviceID.Text = SystemSerialNumber()
    End Sub

    ''' <summary>
    ''' Returns "" when there are no instances; otherwise it returns the first instance's serial
    ''' without its first two characters, e.g. "ABC123" gives "C123".
    ''' </summary>
    Private Function SystemSerialNumber() As String

        Dim objItems As ManagementObjectCollection
        SystemSerialNumber = ""

        objItems =
            New ManagementClass("Win32_BaseBoard").GetInstances

        If objItems.Count > 0 Then
            For Each b As ManagementObject In objItems
                SystemSerialNumber = b.Item("SerialNumber").ToString

                If SystemSerialNumber.Length > 0 Then
                    SystemSerialNumber = SystemSerialNumber.Substring(2)
                End If
                Exit For
            Next
        End If

    End Function

    Private Sub TxtDeviceID_MouseClick(sender As Object, e As MouseEventArgs) Handles TxtDeviceID.MouseClick

        Clipboard.SetText(SystemSerialNumber)
        MsgBox("The device ID has been copied", 64, "OK")

    End Sub

    Private Sub Btn_Login_Click(sender As Object, e As EventArgs) Handles Btn_Login.Click
        If Func.EncryptString(SystemSerialNumber, "ACTIVATION_SECRET_PLACEHOLDER") = TxtKey.Text Then

            ' CreateSubKey opens the key if it exists, so a second activation overwrites LoginKey.
            Dim dialog As Microsoft.Win32.RegistryKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\MyAppzbb2")
            dialog.SetValue("LoginKey", TxtKey.Text, RegistryValueKind.String)
            dialog.Close()
            MsgBox("تم حفظ المفتاح بنجاح.", MsgBoxStyle.Information, "نجاح")
        Else
            MsgBox("Invalid key.", MsgBoxStyle.Critical, "Error")
        End If
    End Sub


    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
End Class
