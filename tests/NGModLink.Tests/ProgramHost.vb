Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts NGModLink.exe as the program starts, through its own Main (My.Application.Run) with the
''' given arguments, in an application domain of its own, and runs a test body on its UI thread
''' against the main form. A failure inside comes back as the test's failure.
''' </summary>
Public Module ProgramHost
    ''' <summary>
    ''' CodeBase is a file URI; taking the local path of its directory gives the folder where
    ''' NGModLink.exe must lie.
    ''' </summary>
    Public ReadOnly BinDir As String = Path.GetDirectoryName(New Uri(GetType(ProgramHost).Assembly.CodeBase).LocalPath)
    Public ReadOnly ExePath As String = Path.Combine(BinDir, "NGModLink.exe")
    Public ReadOnly DataDir As String = "/usr/share/Belrarex/NGModLink"

    ''' <summary>
    ''' Runs body, a Shared method of the tests, inside the started program.
    ''' </summary>
    Public Sub RunProgram(body As Action(Of frmMain), ParamArray args() As String)
        ' A new application domain per run gives the program fresh static state, including
        ' My.Application. It uses the exe's own configuration file.
        Dim domain As AppDomain = AppDomain.CreateDomain("NGModLink", Nothing, New AppDomainSetup With {.ApplicationBase = BinDir, .ConfigurationFile = ExePath & ".config"})
        Dim sError As String
        Try
            ' The remote object lives inside the new domain. Only the type and method names of the
            ' body cross the boundary, and the method is resolved again on that side.
            Dim remote As ProgramRemote = CType(domain.CreateInstanceAndUnwrap(GetType(ProgramRemote).Assembly.FullName, GetType(ProgramRemote).FullName), ProgramRemote)
            sError = remote.Run(body.Method.DeclaringType.AssemblyQualifiedName, body.Method.Name, args)
        Finally
            ' The domain is unloaded even when Run throws, which also unloads the program.
            AppDomain.Unload(domain)
        End Try
        ' A non-null text means the program or the body failed. It becomes this test's failure.
        If sError IsNot Nothing Then Throw New Xunit.Sdk.XunitException(sError)
    End Sub
End Module

Public Class ProgramRemote
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Returns Nothing on success, or the text of what went wrong.
    ''' </summary>
    Public Function Run(sType As String, sMethod As String, args() As String) As String
        Dim sError As String = Nothing
        Dim program As New Thread(Sub()
                                      Try
                                          ' ExecuteAssembly runs the program's Main and blocks
                                          ' this thread until the program ends.
                                          AppDomain.CurrentDomain.ExecuteAssembly(ExePath, args)
                                      Catch ex As Exception
                                          sError = "Program: " & ex.ToString()
                                      End Try
                                  End Sub)
        ' WinForms needs a single-threaded apartment for its UI thread and dialogs.
        program.SetApartmentState(ApartmentState.STA)
        ' As a background thread, a program that never ends does not keep the test process alive.
        program.IsBackground = True
        program.Start()
        Dim main As frmMain = Nothing
        Dim limit As Date = Now.AddSeconds(30)
        ' Polls every 50 ms for up to 30 s for a visible main form. It stops early if Main has
        ' already ended, for example by throwing.
        Do While main Is Nothing AndAlso Now < limit AndAlso program.IsAlive
            Thread.Sleep(50)
            main = Application.OpenForms.OfType(Of frmMain)().FirstOrDefault(Function(f) f.Visible)
        Loop
        If main Is Nothing Then Return If(sError, "The main form did not open")
        Dim body As MethodInfo = Type.GetType(sType).GetMethod(sMethod, BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
        ' The body runs on the program's UI thread. The program is closed afterwards whether the
        ' body passed or failed.
        Dim done As IAsyncResult = main.BeginInvoke(Sub()
                                                        Try
                                                            body.Invoke(Nothing, New Object() {main})
                                                        Catch ex As TargetInvocationException
                                                            ' Reflection wraps the assertion's exception, so the
                                                            ' inner one is reported.
                                                            sError = ex.InnerException.ToString()
                                                        End Try
                                                        Ui.CloseProgram(main)
                                                    End Sub)
        ' After three minutes the titles of the forms still open are reported, which shows a
        ' dialog nobody answered.
        If Not done.AsyncWaitHandle.WaitOne(180000) Then Return If(sError, "") & " The test did not end: " & String.Join(", ", Application.OpenForms.Cast(Of Form)().Select(Function(f) f.Text))
        ' After the body, Main gets up to 30 s to return.
        If Not program.Join(30000) Then sError = If(sError, "") & " The program did not end"
        Return sError
    End Function
End Class
