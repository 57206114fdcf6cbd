Imports System.Reflection

''' <summary>
''' Test host: the tests start it as a process, like zugcmd.exe, to run a job behind the licence
''' check. The converter reads its switches from Environment.GetCommandLineArgs, which cannot be
''' set inside the test process, and makes its own library objects, so the licensed state is set
''' here, in this process, the way a test may: ZUGFeRDCache.SomethingIsLicensed, the engine
''' stand-ins' private shared _licensed flags, and the private _licensed field of each library
''' object (XML, PDF) as it is made. Those constructors register the object's MyHandler for
''' AppDomain.UnhandledException; a Harmony postfix on that registration sets the field of the
''' handler's object. Then zugcmd's own Main runs with the arguments given to this host.
''' </summary>
Module Host

    Function Main() As Integer
        Dim library As Assembly = Assembly.Load("AlviNia")
        library.GetType("AlviNia.ZUGFeRDCache", True).GetField("SomethingIsLicensed").SetValue(Nothing, True)
        For Each asm As Assembly In {library, Assembly.Load("Stubs")}
            For Each t As Type In Types(asm)
                Dim f As FieldInfo = LicensedField(t, BindingFlags.Static)
                If f IsNot Nothing Then
                    f.SetValue(Nothing, True)
                End If
            Next
        Next

        Dim harmony As New HarmonyLib.Harmony("zugcmd.tests.host")
        harmony.Patch(GetType(AppDomain).GetMethod("add_UnhandledException"), postfix:=New HarmonyLib.HarmonyMethod(GetType(Host).GetMethod("SetLicensed")))

        Return CInt(Assembly.Load("zugcmd").GetType("zugcmd.converter", True).GetMethod("Main").Invoke(Nothing, Nothing))
    End Function

    Private Function Types(asm As Assembly) As Type()
        Try
            Return asm.GetTypes()
        Catch ex As ReflectionTypeLoadException
            Return ex.Types.Where(Function(x) x IsNot Nothing).ToArray()
        End Try
    End Function

    ''' <summary>
    ''' The private Boolean field _licensed (any case) of a type, shared or instance, or Nothing.
    ''' </summary>
    Private Function LicensedField(t As Type, kind As BindingFlags) As FieldInfo
        Return t.GetFields(BindingFlags.NonPublic Or BindingFlags.DeclaredOnly Or kind).FirstOrDefault(Function(f) f.FieldType Is GetType(Boolean) AndAlso f.Name.ToLower() = "_licensed")
    End Function

    Public Sub SetLicensed(value As UnhandledExceptionEventHandler)
        If value Is Nothing OrElse value.Target Is Nothing Then
            Exit Sub
        End If
        Dim f As FieldInfo = LicensedField(value.Target.GetType(), BindingFlags.Instance)
        If f IsNot Nothing Then
            f.SetValue(value.Target, True)
        End If
    End Sub

End Module
