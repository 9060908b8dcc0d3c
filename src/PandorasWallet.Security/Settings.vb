' Per-account application settings, read and written through the inherited GetValue and SetValue,
' with each value keyed by a setting name plus the owning account's name so several accounts keep
' separate values. Every getter passes a default for its setting. The two count setters reject
' values below 1. CopyTo moves all four values to another account's settings, and Delete passes
' this account's name to the base Delete.
Imports EvdaLor

Public Class Settings : Inherits AutomaticApplicationSettings
    ''' <summary>
    ''' The account whose Name scopes every stored value; it must be set, since every accessor
    ''' dereferences it.
    ''' </summary>
    Private vOwner As Account

    Private Const IdleMinutesSetting As String = "IdleMinutesSetting"
    Private Const MaximumTriesSetting As String = "MaximumTriesSetting"
    Private Const AutoCloseSetting As String = "AutoCloseSetting"
    Private Const SecurityActionSetting As String = "SecurityActionSetting"

    Private Const IdleMinutesSettingDefault As Integer = 1
    Private Const MaximumTriesSettingDefault As Integer = 3
    Private Const AutoCloseSettingDefault As Boolean = False
    ''' <summary>
    ''' Kept as Integer, so SecurityAction casts it back to the enum on read.
    ''' </summary>
    Private Const SecurityActionSettingDefault As Integer = SecurityActionType.CloseApplication

    Friend Sub New(ByVal Account As Account)
        vOwner = Account
    End Sub

    Public Property SecurityAction As SecurityActionType
        Get
            Return CType(GetValue(Of Integer)(SecurityActionSetting, SecurityActionSettingDefault, vOwner.Name), SecurityActionType)
        End Get
        Set(ByVal value As SecurityActionType)
            SetValue(Of SecurityActionType)(SecurityActionSetting, value, vOwner.Name)
        End Set
    End Property

    Public Property AutoClose As Boolean
        Get
            Return GetValue(Of Boolean)(AutoCloseSetting, AutoCloseSettingDefault, vOwner.Name)
        End Get
        Set(ByVal value As Boolean)
            SetValue(Of Boolean)(AutoCloseSetting, value, vOwner.Name)
        End Set
    End Property

    Public Property IdleMinutes As Integer
        Get
            Return GetValue(Of Integer)(IdleMinutesSetting, IdleMinutesSettingDefault, vOwner.Name)
        End Get
        Set(ByVal value As Integer)
            ' Zero or negative values throw, e.g. 0 fails and 1 is stored.
            If value < 1 Then Throw New ArgumentOutOfRangeException("IdleMinutes")
            SetValue(Of Integer)(IdleMinutesSetting, value, vOwner.Name)
        End Set
    End Property

    Public Property MaximumTriesPerLogin As Integer
        Get
            Return GetValue(Of Integer)(MaximumTriesSetting, MaximumTriesSettingDefault, vOwner.Name)
        End Get
        Set(ByVal value As Integer)
            If value < 1 Then Throw New ArgumentOutOfRangeException("MaxTriesPerLogin")
            SetValue(Of Integer)(MaximumTriesSetting, value, vOwner.Name)
        End Set
    End Property

    ''' <summary>
    ''' Uses the target's setters, so the target's account name keys the copied values and the range
    ''' checks run again.
    ''' </summary>
    Friend Sub CopyTo(ByVal NewSettings As Settings)
        NewSettings.AutoClose = AutoClose
        NewSettings.SecurityAction = SecurityAction
        NewSettings.MaximumTriesPerLogin = MaximumTriesPerLogin
        NewSettings.IdleMinutes = IdleMinutes
    End Sub

    Public Overrides Sub Delete()
        Delete(vOwner.Name)
    End Sub

    Public Enum SecurityActionType As Integer
        CloseApplication = 0
        PromptDeletion = 1
        DeleteEverything = 2
    End Enum
End Class
