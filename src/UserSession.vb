''' <summary>
''' هذه الوحدة المسؤولة عن تخزين معلومات المستخدم الحالي المسجل دخوله
''' هذه المعلومات تُخزن في الذاكرة فقط ولا يتم حفظها في ملف أو قاعدة بيانات
''' عند إغلاق البرنامج تُمسح هذه المعلومات تلقائياً
''' </summary>
Public Module UserSession

    ''' <summary>
    ''' الإيميل الخاص بالمستخدم المسجل
    ''' </summary>
    Public CurrentUserEmail As String = ""

    ''' <summary>
    ''' معرف المستخدم كما تم توليده من قاعدة البيانات
    ''' </summary>
    Public CurrentUserId As String = ""

    ''' <summary>
    ''' تاريخ انتهاء الاشتراك الخاص بالمستخدم
    ''' إذا كان اشتراك مدى الحياة، سيكون null
    ''' </summary>
    Public CurrentUserEndDate As DateTime? = Nothing

    ''' <summary>
    ''' رتبة المستخدم (admin أو user)
    ''' </summary>
    Public CurrentUserRole As String = ""

    ''' <summary>
    ''' حالة المستخدم (نشط أو محظور)
    ''' true = نشط، false = محظور
    ''' </summary>
    Public CurrentUserIsActive As Boolean = True

    ''' <summary>
    ''' دالة مساعدة لحساب الأيام المتبقية من الاشتراك
    ''' إذا كان الاشتراك مدى الحياة، ترجع 0
    ''' </summary>
    Public Function GetRemainingDays() As Integer
        ' A lifetime subscription returns 0, the same as an expired one, so only
        ' IsSubscriptionValid tells the two apart.
        If Not CurrentUserEndDate.HasValue Then Return 0

        ' Local time is used, and the stored end date is compared as it is, with no conversion of
        ' its Kind.
        Dim remaining As TimeSpan = CurrentUserEndDate.Value - DateTime.Now
        ' A partial day counts as a whole one: 1.2 days left gives 2 and 0.1 gives 1, while past
        ' end dates give negative values that are clamped to 0.
        Return Math.Max(0, CInt(Math.Ceiling(remaining.TotalDays)))
    End Function

    ''' <summary>
    ''' دالة التحقق من أن الاشتراك ما زال ساري
    ''' </summary>
    Public Function IsSubscriptionValid() As Boolean
        ' إذا لم يكن هناك تاريخ انتهاء (اشتراك مدى الحياة) فهو ساري دائماً
        If Not CurrentUserEndDate.HasValue Then Return True

        ' إذا كان هناك تاريخ انتهاء، نتحقق من أنه أكبر من الوقت الحالي
        Return DateTime.Now < CurrentUserEndDate.Value
    End Function

    ''' <summary>
    ''' دالة لمسح بيانات المستخدم (عند تسجيل الخروج)
    ''' </summary>
    Public Sub ClearSession()
        CurrentUserEmail = ""
        CurrentUserId = ""
        CurrentUserEndDate = Nothing
        CurrentUserRole = ""
        ' IsActive goes back to True, its initial value, not to False.
        CurrentUserIsActive = True
    End Sub

End Module
