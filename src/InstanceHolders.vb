Imports System.Threading

Namespace InstanceHolders
    ''' <summary>
    ''' Keeps one T for each thread, made by that thread's first GetInstance()
    ''' </summary>
    Friend NotInheritable Class ThreadInstance(Of T)
        ' No New constraint on T: Mono refuses ThreadInstance(Of WindowFactory) with one.
        Private ReadOnly Instances As New ThreadLocal(Of T)(Function() Activator.CreateInstance(Of T)())

        Friend Function GetInstance() As T
            Return Instances.Value
        End Function
    End Class
End Namespace
