Namespace Global.DigSigStamp.DemandLoading

    ''' <summary>
    ''' Registers the plug-in with the host, so that it loads at every start-up.
    ''' </summary>
    Public Class RegistryUpdate

        ''' <summary>
        ''' Writes the demand-load entry under the host's user registry product key. LOADCTRLS 2
        ''' loads the plug-in at start-up, so the overrule is active for every drawing.
        ''' </summary>
        Public Shared Sub RegisterForDemandLoading()
            Dim plugin As Assembly = Assembly.GetExecutingAssembly()
            Dim appKey As String = HostApplicationServices.Current.UserRegistryProductRootKey & _
                                   "\Applications\" & plugin.GetName().Name
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(appKey)
                key.SetValue("DESCRIPTION", "Draws a digital signature stamp in place of marked blocks", RegistryValueKind.String)
                key.SetValue("LOADCTRLS", 2, RegistryValueKind.DWord)
                key.SetValue("LOADER", plugin.Location, RegistryValueKind.String)
                key.SetValue("MANAGED", 1, RegistryValueKind.DWord)
            End Using
        End Sub

    End Class

End Namespace
