Imports System.Reflection

''' <summary>
''' Test host: the tests start it as a process, like zugcmd.exe, to run a job behind the licence
''' check. The converter reads its switches from Environment.GetCommandLineArgs, which cannot be
''' set inside the test process, and makes its own library objects, so the licensed state is set
''' here, in this process, the way a test may: ZUGFeRDCache.SomethingIsLicensed, and the private
''' _licensed field of each library and engine object right after it is made (Harmony postfix on
''' the constructors). Then zugcmd's own Main runs with the arguments given to this host.
''' </summary>
Module Host

    Function Main() As Integer
        Dim library As Assembly = Assembly.Load("AlviNia")
        library.GetType("AlviNia.ZUGFeRDCache", True).GetField("SomethingIsLicensed").SetValue(Nothing, True)

        Dim harmony As New HarmonyLib.Harmony("zugcmd.tests.host")
        Dim postfix As New HarmonyLib.HarmonyMethod(GetType(Host).GetMethod("SetLicensed", BindingFlags.Public Or BindingFlags.Static))
        For Each asm As Assembly In {library, Assembly.Load("Stubs")}
            Dim types As Type()
            Try
                types = asm.GetTypes()
            Catch ex As ReflectionTypeLoadException
                types = ex.Types.Where(Function(x) x IsNot Nothing).ToArray()
            End Try
            For Each t As Type In types
                If LicensedField(t) IsNot Nothing And Not t.IsGenericTypeDefinition Then
                    For Each ctor As ConstructorInfo In t.GetConstructors(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
                        harmony.Patch(ctor, postfix:=postfix)
                    Next
                End If
            Next
        Next

        Return CInt(Assembly.Load("zugcmd").GetType("zugcmd.converter", True).GetMethod("Main").Invoke(Nothing, Nothing))
    End Function

    ''' <summary>
    ''' The private Boolean instance field _licensed (any case) of a type, or Nothing.
    ''' </summary>
    Private Function LicensedField(t As Type) As FieldInfo
        Return t.GetFields(BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).FirstOrDefault(Function(f) f.FieldType Is GetType(Boolean) AndAlso f.Name.ToLower() = "_licensed")
    End Function

    Public Sub SetLicensed(__instance As Object)
        Dim t As Type = __instance.GetType()
        While t IsNot Nothing
            Dim f As FieldInfo = LicensedField(t)
            If f IsNot Nothing Then
                f.SetValue(__instance, True)
            End If
            t = t.BaseType
        End While
    End Sub

End Module
