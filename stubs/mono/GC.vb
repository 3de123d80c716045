' STAND-IN for System.GC under Mono, whose GC.WaitForFullGCComplete throws NotImplementedException.
' WeldaTix never registers for full-GC notifications, so on .NET Framework that call returns
' NotApplicable at once; this does the same. Collect is handed to the runtime's own GC.
' Built into WeldaTix only off Windows (see src/WeldaTix.vbproj), like the OLE DB stand-in.
Namespace Global.System

    Public NotInheritable Class GC
        Private Shared ReadOnly RuntimeCollect As Reflection.MethodInfo = GetType(Object).Assembly.GetType("System.GC").GetMethod("Collect", Type.EmptyTypes)

        Public Shared Sub Collect()
            RuntimeCollect.Invoke(Nothing, Nothing)
        End Sub

        Public Shared Function WaitForFullGCComplete() As GCNotificationStatus
            Return GCNotificationStatus.NotApplicable
        End Function
    End Class

End Namespace
