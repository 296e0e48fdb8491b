' Stand-in for IIS's Microsoft.Web.Administration, which NuGet does not serve. Its one pool, named as
' the ReportingApplicationPool setting says, stands for the running application: recycling it
' unloads the application, which starts again on the next request. As IIS lets a recycled pool
' finish its requests, the unload waits a moment for the running request to be answered.

Namespace Microsoft.Web.Administration

    Public Enum ObjectState
        Starting
        Started
        Stopping
        Stopped
        Unknown
    End Enum

    Public Class ApplicationPool
        Public Property Name As String
        Public Property State As ObjectState = ObjectState.Started

        Public Sub Recycle()
            Threading.ThreadPool.QueueUserWorkItem(
                Sub(state)
                    Threading.Thread.Sleep(500)
                    HttpRuntime.UnloadAppDomain()
                End Sub)
        End Sub

        Public Function Start() As ObjectState
            Recycle()
            State = ObjectState.Started
            Return State
        End Function
    End Class

    Public Class ApplicationPoolCollection
        Default Public ReadOnly Property Item(name As String) As ApplicationPool
            Get
                If String.IsNullOrEmpty(name) OrElse name <> ConfigurationManager.AppSettings("ReportingApplicationPool") Then Return Nothing
                Return New ApplicationPool With {.Name = name}
            End Get
        End Property
    End Class

    Public Class ServerManager
        Implements IDisposable

        Public ReadOnly Property ApplicationPools As New ApplicationPoolCollection

        ' The stand-in holds no handles to let go of.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
