' Shared by the tests: a fresh folder per test, a DaldaRix folder copied from the one shipped
' beside the program (so settings written by a test stay in it), and calls to frmUtils's
' private methods as its links make them.
Public Module TestFolder
    Public Function NewFolder() As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "telveLioTests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    ''' <summary>Points the DaldaRix folder at a copy of the shipped one, with the settings given.</summary>
    Public Function NewDaldarix(ParamArray sSettings() As String) As String
        Dim sFolder As String = NewFolder()
        Dim sShipped As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DaldaRix")
        For Each sFile As String In Directory.GetFiles(sShipped, "*", SearchOption.AllDirectories)
            Dim sTarget As String = sFolder & sFile.Substring(sShipped.Length)
            Directory.CreateDirectory(Path.GetDirectoryName(sTarget))
            File.Copy(sFile, sTarget)
        Next
        File.WriteAllLines(Path.Combine(sFolder, "Settings.txt"), sSettings)
        Environment.SetEnvironmentVariable("DALDARIX", sFolder)
        Return sFolder
    End Function

    Public Function CallPrivate(oTarget As Object, sMethod As String, ParamArray oArgs() As Object) As Object
        Dim myMethod As MethodInfo = oTarget.GetType().GetMethod(sMethod, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
        Try
            Return myMethod.Invoke(oTarget, oArgs)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function
End Module
