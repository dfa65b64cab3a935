Namespace Enums
    ''' <summary>
    ''' Hub names in lower case, grouped as constants.
    ''' </summary>
    Public Structure SignalRHubs
        ''' <summary>
        ''' Const members are implicitly Shared, so callers read these as SignalRHubs.UserHub
        ''' without an instance of the structure.
        ''' </summary>
        Public Const UserHub As String = "userhub"
        Public Const DashboardHub As String = "dashboardhub"
        Public Const ServerAppHub As String = "serverapphub"
        Public Const AdminHub As String = "adminhub"
        Public Const DataLoaderHub As String = "dataloaderhub"
        Public Const LoginHub As String = "loginhub"
        ''' <summary>
        ''' All seven values differ, so any new hub constant needs a string unused by the others.
        ''' </summary>
        Public Const SupportChatHub As String = "supportchathub"
    End Structure
End Namespace
