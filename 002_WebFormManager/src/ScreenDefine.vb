''' <summary>
''' String constants that name page identifiers for the home status-update screen and the user edit,
''' new-user and password-change screens, each paired with a confirm screen, plus the session key
''' name "PID".
''' </summary>
Public Class ScreenDefine


    Public Const pageId_Home_StatusUpdate As String = "PIDHomeStatusUpdate"
    Public Const pageId_Home_StatusUpdateConfirm As String = "PIDHomeStatusUpdateConfirm"

    Public Const pageId_User_EditUser As String = "PIDUserEditUser"
    Public Const pageId_User_EditUserConfirm As String = "PIDUserEditUserConfirm"
    Public Const pageId_User_NewUser As String = "PIDUserNewUser"
    Public Const pageId_User_NewUserConfirm As String = "PIDUserNewUserConfirm"
    Public Const pageId_User_PasswordChange As String = "PIDUserPasswordChnage"
    Public Const pageId_User_PasswordChangeConfirm As String = "PIDUserPasswordChnageConfirm"

    Public Const sessionID_PID As String = "PID"

End Class
