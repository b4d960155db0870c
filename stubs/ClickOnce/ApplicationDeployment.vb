' Stands in for ClickOnce's System.Deployment.Application.ApplicationDeployment (.NET Framework),
' which Mono's System.Deployment lacks. Only the member the program calls: it is never network
' deployed.
Namespace Global.System.Deployment.Application
    Public NotInheritable Class ApplicationDeployment
        Public Shared ReadOnly IsNetworkDeployed As Boolean = False
    End Class
End Namespace
