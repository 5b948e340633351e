' Holds licence state and a TLLInterface handle; setting DisableTimer to True raises
' DisableCheckTimer for subscribers.
Imports TreeksLicensingLibrary2.EasyIntegration

Public Class Licence
    Public tlli As TreeksLicensingLibrary2.EasyIntegration.TLLInterface
    Public Delegate Sub DisableCheckTimerEventHandler()
    Public Event DisableCheckTimer As DisableCheckTimerEventHandler

    Public PlayerCount As Integer = 0
    Public loginpassword As String = ""

    Public isValid As Boolean = False
    Public _disabletimer As Boolean = False
    Public Property DisableTimer As Boolean
        Get
            Return _disabletimer
        End Get
        Set(ByVal value As Boolean)
            ' Assigning False raises nothing, and neither branch writes _disabletimer.
            If value = True Then
                RaiseEvent DisableCheckTimer()
            End If
        End Set
    End Property


End Class
