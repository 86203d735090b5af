Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test runs in a fresh game folder (a temporary folder with Scripts\ in it, as the mod's
''' relative paths expect) and a fresh stand-in world.
''' </summary>
Public MustInherit Class TestGame
    Implements IDisposable

    Protected ReadOnly gameFolder As String
    ''' <summary>The part's main ini, named after its assembly less ".net".</summary>
    Protected ReadOnly mainIni As String = "Scripts/" & GetType(SomeNativeCalls).Assembly.GetName().Name.Replace(".net", "") & ".ini"
    Private ReadOnly oldFolder As String = Environment.CurrentDirectory

    Protected Sub New()
        gameFolder = Path.Combine(Path.GetTempPath(), "trace-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(gameFolder, "Scripts"))
        Environment.CurrentDirectory = gameFolder
        StandIn.Reset()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = oldFolder
        Try
            Directory.Delete(gameFolder, True)
        Catch
        End Try
    End Sub
End Class
