' Stand-in for ClickOnce deployment (System.Deployment.Application), which Mono lacks. Compiled into
' the program when not on Windows, where nothing is a ClickOnce install.
Namespace Global.System.Deployment.Application

    Public Class ApplicationDeployment

        Public Shared ReadOnly Property IsNetworkDeployed As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Only a ClickOnce install has a deployment, so there is none to give here.
        ''' </summary>
        Public Shared ReadOnly Property CurrentDeployment As ApplicationDeployment
            Get
                Throw New InvalidOperationException("The application is not a ClickOnce install.")
            End Get
        End Property

        Public ReadOnly Property CurrentVersion As Version

    End Class

End Namespace
