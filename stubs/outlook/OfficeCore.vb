' Stand-in for Office's core types (Microsoft.Office.Core) that the add-in's balloon helpers name.
' There is no Office Assistant here: Application.Assistant is always Nothing, so these types only
' let the add-in build.
Namespace Microsoft.Office.Core

    Public Enum MsoAnimationType
        msoAnimationGetAttentionMajor = 11
    End Enum

    Public Enum MsoIconType
        msoIconTip = 3
    End Enum

    Public Interface Assistant
        ReadOnly Property NewBalloon As Balloon
    End Interface

    Public Interface Balloon
        Property Animation As MsoAnimationType
        Property Heading As String
        Property Text As String
        Property Icon As MsoIconType
        ReadOnly Property Checkboxes As BalloonCheckboxes
        Function Show() As Integer
    End Interface

    Public Interface BalloonCheckboxes
        Default ReadOnly Property Item(ByVal Index As Object) As BalloonCheckbox
    End Interface

    Public Interface BalloonCheckbox
        Property Text As String
        Property Checked As Boolean
    End Interface

End Namespace
