Imports System.ComponentModel
Imports Microsoft.Web.WebView2.Core ' النواة
Imports Microsoft.Web.WebView2.WinForms ' عنصر التصميم

Public Class frmPrintAll

    Private ReadOnly _htmlToLoad As String

    ' دالة البناء التي تستقبل كود الـ HTML من البرنامج الرئيسي ليتم حقنه داخل النافذة مباشرة
    Public Sub New(ByVal htmlToLoad As String)
        InitializeComponent()
        ' A null argument becomes an empty string, so NavigateToString in Load always receives a
        ' string.
        _htmlToLoad = If(htmlToLoad, String.Empty)
    End Sub
    Private Sub frmPrintAll_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' CoreWebView2 stays Nothing if initialization in Load failed or has not finished when
            ' the form closes, so the handler is only removed once it could have been added.
            If WebView21?.CoreWebView2 IsNot Nothing Then
                RemoveHandler WebView21.CoreWebView2.NavigationCompleted, AddressOf CoreWebView2_NavigationCompleted
            End If
        Catch : End Try
    End Sub
    Private Async Sub CoreWebView2_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        ' عند انتهاء تحميل الـ HTML، نعطي مهلة زمنية بسيطة تضمن استقرار الصفحة ثم نطلب نافذة الطباعة تلقائياً
        Try
            ' The short pause gives the loaded page time to settle before the print dialog is
            ' requested.
            Await Task.Delay(200)
            Await WebView21.CoreWebView2.ExecuteScriptAsync("window.print();")
        Catch ex As Exception
            MessageBox.Show("تعذر تنفيذ أمر الطباعة: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Private Async Sub frmPrintAll_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' تهيئة بيئة WebView2 الأساسية
            Dim env = Await CoreWebView2Environment.CreateAsync()
            Await WebView21.EnsureCoreWebView2Async(env)

            ' The handler is attached before navigation starts so the first NavigationCompleted is
            ' not missed; FormClosing detaches it again.
            AddHandler WebView21.CoreWebView2.NavigationCompleted, AddressOf CoreWebView2_NavigationCompleted
            WebView21.NavigateToString(_htmlToLoad)
        Catch ex As Exception
            MessageBox.Show("فشل في تهيئة صفحة الطباعة: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
