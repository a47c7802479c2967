' Stand-in for DevExpress's MarqueeProgressBarControl (DevExpress WinForms editors), which no
' package registry serves. Only what frmDashboard uses: the control, its Properties (designer
' BeginInit/EndInit and ProgressAnimationMode) and ProgressAnimationMode.Cycle. The work is done by
' a WinForms ProgressBar in marquee style.

Namespace Global.DevExpress.Utils.Drawing
    Public Enum ProgressAnimationMode
        Cycle
    End Enum
End Namespace

Namespace Global.DevExpress.XtraEditors
    Public Class MarqueeProgressBarControl
        Inherits System.Windows.Forms.ProgressBar

        Public ReadOnly Property Properties As MarqueeProgressBarProperties

        Public Sub New()
            Properties = New MarqueeProgressBarProperties(Me)
            Properties.Apply()
        End Sub
    End Class

    Public Class MarqueeProgressBarProperties
        Implements System.ComponentModel.ISupportInitialize

        Private ReadOnly owner As MarqueeProgressBarControl
        Private initializing As Boolean
        Private mode As DevExpress.Utils.Drawing.ProgressAnimationMode = DevExpress.Utils.Drawing.ProgressAnimationMode.Cycle

        Friend Sub New(owner As MarqueeProgressBarControl)
            Me.owner = owner
        End Sub

        Public Property ProgressAnimationMode As DevExpress.Utils.Drawing.ProgressAnimationMode
            Get
                Return mode
            End Get
            Set(value As DevExpress.Utils.Drawing.ProgressAnimationMode)
                mode = value
                Apply()
            End Set
        End Property

        ' Cycle: the block runs across the bar again and again, the ProgressBar's marquee.
        Friend Sub Apply()
            If initializing Then Return
            owner.Style = System.Windows.Forms.ProgressBarStyle.Marquee
            owner.MarqueeAnimationSpeed = 30
        End Sub

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
            initializing = True
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
            initializing = False
            Apply()
        End Sub
    End Class
End Namespace
