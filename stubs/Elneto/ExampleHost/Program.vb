' Stands in for the add-in host (the add-in engine inside Outlook): loads TimedEmailOrganizer.dll,
' hands the module an engine (CEngine), opens an explorer window and calls YSShutdown on exit.
' Usage: ExampleHost.exe [path of TimedEmailOrganizer.dll]; the mail store is TEO_MAILSTORE.
Imports System.Reflection
Imports ElnetoInterfaceEngine

Public Module Program
    Public Sub Main(args As String())
        Application.EnableVisualStyles()
        Dim modulePath As String = If(args.Length > 0, args(0), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TimedEmailOrganizer.dll"))
        Dim moduleType As Type = Assembly.LoadFrom(modulePath).GetTypes().First(Function(t) GetType(IModuleAPI).IsAssignableFrom(t) AndAlso t.IsClass)
        Dim theModule As IModuleAPI = CType(Activator.CreateInstance(moduleType), IModuleAPI)

        Dim engine As New CEngine(theModule, New Microsoft.Office.Interop.Outlook.Application)
        theModule.YSStartup(engine)
        theModule.YSExplorerOpen(engine.olApp.ActiveExplorer)
        engine.ExplorerWindow.RefreshList()
        Application.Run(engine.ExplorerWindow)
        theModule.YSExplorerClose(engine.olApp.ActiveExplorer)
        theModule.YSShutdown()
    End Sub
End Module
