Option Strict On
Option Explicit On

Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' نظام فترة التقييم: تُسجَّل بداية الفترة عند أول تشغيل،
''' ويحسم الوقت الحقيقي ما إن كانت الفترة سارية أم منتهية، ويُعدّ إرجاع
''' ساعة الجهاز إلى ما قبل آخر استعمال مسجّل تلاعباً.
''' السجل يُنسَخ في مكانين: مفتاح في سجل النظام، ونسخة احتياطية في
''' مجلد بيانات التطبيق.
''' </summary>
Public Module TrialManager

    Private Const REG_PATH As String = "Software\Welbedor\Pro\Secure"
    Private Const SALT As String = "WelbedorPro_Trial_Salt_2026"
    Private Const BACKUP_FOLDER As String = "WelbedorProLicense"

    Public Const TrialDays As Integer = 7

    ' تسامح بفرق الساعة: إعادة ضبط الساعة التلقائي عند الاتصال بالإنترنت لا يُعدّ تلاعباً.
    Private Const ClockToleranceMinutes As Integer = 5

    Public Enum TrialStatus
        Valid = 0
        Expired = 1
        Tampered = 2
        NotStarted = 3
    End Enum

    Private Class TrialRecord
        Public Started As Long
        Public LastUsed As Long
    End Class

    Public Function StartTrial() As Boolean
        Try
            Dim damaged = False
            ' Any existing or damaged record blocks a restart; a new period begins only when
            ' neither copy exists at all.
            If ReadRecord(damaged) IsNot Nothing OrElse damaged Then Return False ' يوجد سجل
            Dim nowTicks = DateTime.UtcNow.Ticks
            Return SaveRecord(nowTicks, nowTicks)
        Catch
            Return False
        End Try
    End Function

    Public Function CheckTrialStatus() As TrialStatus
        Try
            Dim damaged = False
            Dim record = ReadRecord(damaged)
            ' No copy present means the trial never started; copies present but none valid counts
            ' as tampering.
            If record Is Nothing Then Return If(damaged, TrialStatus.Tampered, TrialStatus.NotStarted)

            Dim now = DateTime.UtcNow.Ticks

            ' الساعة الحالية أقدم من آخر استعمال مسجّل: تلاعب مشبوه.
            If now < record.LastUsed - TimeSpan.FromMinutes(ClockToleranceMinutes).Ticks Then
                ' Writing the merged record back restores a copy that was deleted or damaged.
                SaveRecord(record.Started, record.LastUsed)
                Return TrialStatus.Tampered
            End If

            ' السجل السليم يقرر: المدة تنقضي بالوقت الحقيقي ولا تنكمش بتأخير الساعة.
            If now >= New DateTime(record.Started).AddDays(TrialDays).Ticks Then
                SaveRecord(record.Started, record.LastUsed)
                Return TrialStatus.Expired
            End If

            ' Math.Max keeps LastUsed from moving backward when the clock is within the tolerance
            ' window behind it.
            SaveRecord(record.Started, Math.Max(now, record.LastUsed))
            Return TrialStatus.Valid
        Catch
            ' Any unexpected error is reported as tampering, so failure never yields Valid.
            Return TrialStatus.Tampered
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when no valid record exists; the stored ticks are read as UTC and shown in
    ''' local time.
    ''' </summary>
    Public Function TrialEndsAt() As Date?
        Dim damaged = False
        Dim record = ReadRecord(damaged)
        If record Is Nothing Then Return Nothing
        Return New DateTime(record.Started, DateTimeKind.Utc).AddDays(TrialDays).ToLocalTime()
    End Function

    Private Function ReadRecord(ByRef damaged As Boolean) As TrialRecord
        Dim result As TrialRecord = Nothing
        Dim hasAny = False
        For Each copy In {ReadRegistry(), ReadBackup()}
            ' Nothing means the copy is absent; the backup's empty array on a read error counts as
            ' present but fails parsing.
            If copy Is Nothing Then Continue For
            hasAny = True
            Dim r = ParseRecord(copy)
            If r Is Nothing Then Continue For
            If result Is Nothing Then
                result = r
            Else
                ' نأخذ أقدم بداية وأحدث استعمال من النسختين.
                result.Started = Math.Min(result.Started, r.Started)
                result.LastUsed = Math.Max(result.LastUsed, r.LastUsed)
            End If
        Next
        ' وجود السجل مع فساده يُحكَم به، أما غيابه التام فهو فترة جديدة لا دليل تلاعب فيها.
        damaged = hasAny AndAlso result Is Nothing
        Return result
    End Function

    Private Function ReadRegistry() As String()
        Using key = Registry.CurrentUser.OpenSubKey(REG_PATH)
            If key Is Nothing Then Return Nothing
            Dim started = Convert.ToString(key.GetValue("TS"))
            Dim lastUsed = Convert.ToString(key.GetValue("LA"))
            Dim checksum = Convert.ToString(key.GetValue("CS"))
            ' A key whose three values are all empty is treated as absent.
            If started = "" AndAlso lastUsed = "" AndAlso checksum = "" Then Return Nothing
            Return New String() {started, lastUsed, checksum}
        End Using
    End Function

    Private Function ReadBackup() As String()
        Try
            If Not IO.File.Exists(BackupFile()) Then Return Nothing
            Return IO.File.ReadAllText(BackupFile()).Split("|"c)
        Catch
            Return New String(-1) {} ' موجودة لكنها تحت القفل أو تالفة: لا تغتفر.
        End Try
    End Function

    Private Function ParseRecord(ByVal parts As String()) As TrialRecord
        Dim started As Long, lastUsed As Long
        ' Exactly three parts, two numbers and a checksum that matches them, or the copy is
        ' rejected.
        If parts.Length = 3 AndAlso Long.TryParse(parts(0), started) _
            AndAlso Long.TryParse(parts(1), lastUsed) _
            AndAlso parts(2) = CalculateChecksum(started, lastUsed) Then
            Return New TrialRecord With {.Started = started, .LastUsed = lastUsed}
        End If
        Return Nothing ' سجل فاسد
    End Function

    Private Function SaveRecord(ByVal started As Long, ByVal lastUsed As Long) As Boolean
        Dim checksum = CalculateChecksum(started, lastUsed)
        ' The result is True if at least one copy was written and False only when both writes
        ' fail.
        Dim success = False

        Try ' مفتاح سجل النظام
            Using key = Registry.CurrentUser.CreateSubKey(REG_PATH)
                key.SetValue("TS", started)
                key.SetValue("LA", lastUsed)
                key.SetValue("CS", checksum)
            End Using
            success = True
        Catch
        End Try

        Try ' نسخة في بيانات التطبيق
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(BackupFile()))
            ' The format started|lastUsed|checksum matches the split in ReadBackup.
            IO.File.WriteAllText(BackupFile(), $"{started}|{lastUsed}|{checksum}")
            success = True
        Catch
        End Try

        Return success
    End Function

    Private Function BackupFile() As String
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), BACKUP_FOLDER, "trial.dat")
    End Function

    Private Function CalculateChecksum(ByVal ts As Long, ByVal la As Long) As String
        ' Changing either timestamp invalidates CS, and changing SALT invalidates every stored
        ' record.
        Dim input = $"{ts}-{la}-{SALT}"
        Using sha As SHA256 = SHA256.Create()
            Dim bytes = Encoding.UTF8.GetBytes(input)
            Dim hash = sha.ComputeHash(bytes)
            Return Convert.ToBase64String(hash)
        End Using
    End Function

End Module
