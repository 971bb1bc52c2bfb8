Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Copies the sample installation of stubs/sample to a new temporary folder and points the
' registry (Mono keeps it under MONO_REGISTRY_PATH) at the copy.
Public Module SampleInstallation
    ''' <summary>
    ''' Climbs from the test binaries' folder through its parents until one of them holds
    ''' stubs/sample.
    ''' </summary>
    Public ReadOnly Property SampleFolder As String
        Get
            Dim oDir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
            While Not Directory.Exists(Path.Combine(oDir.FullName, "stubs", "sample"))
                oDir = oDir.Parent
            End While
            Return Path.Combine(oDir.FullName, "stubs", "sample")
        End Get
    End Property

    ' A fresh copy; returns its configuration directory.
    Public Function Fresh() As String
        ' The GUID makes a new root for every call, so copies never collide.
        Dim sRoot As String = Path.Combine(Path.GetTempPath(), "cylatia-" & Guid.NewGuid().ToString("N"))
        CopyFolder(SampleFolder, sRoot)
        ' This must be set before the registry is opened below, so that the keys are written
        ' inside the copy.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(sRoot, "registry"))
        Using oKey As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\CylaTia\CylaTia")
            ' The application reads its configuration and application folders from these values,
            ' so both now point into the copy.
            oKey.SetValue("Configuration Directory", Path.Combine(sRoot, "config"))
            oKey.SetValue("Application Directory", Path.Combine(sRoot, "app"))
        End Using
        Return Path.Combine(sRoot, "config")
    End Function

    ''' <summary>
    ''' Copies files, then recurses into each subfolder. File.Copy does not overwrite, which is fine
    ''' since the target is always new.
    ''' </summary>
    Private Sub CopyFolder(ByVal sFrom As String, ByVal sTo As String)
        Directory.CreateDirectory(sTo)
        For Each sFile As String In Directory.GetFiles(sFrom)
            File.Copy(sFile, Path.Combine(sTo, Path.GetFileName(sFile)))
        Next
        For Each sDir As String In Directory.GetDirectories(sFrom)
            CopyFolder(sDir, Path.Combine(sTo, Path.GetFileName(sDir)))
        Next
    End Sub
End Module
