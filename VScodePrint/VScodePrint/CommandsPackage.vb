Imports System.Runtime.InteropServices
Imports Microsoft.VisualStudio.Shell

Namespace VScodePrint
''' <summary>
''' This is the class that implements the package exposed by this assembly.
'''
''' The minimum requirement for a class to be considered a valid package for Visual Studio
''' is to implement the IVsPackage interface and register itself with the shell.
''' This package uses the helper classes defined inside the Managed Package Framework (MPF)
''' to do it: it derives from the Package class that provides the implementation of the
''' IVsPackage interface and uses the registration attributes defined in the framework to
''' register itself and its components with the shell. These attributes tell the pkgdef creation
''' utility what data to put into .pkgdef file.
'''
''' To get loaded into VS, the package must be referred by &lt;Asset Type="Microsoft.VisualStudio.VsPackage" ...&gt; in .vsixmanifest file.
''' </summary>
<PackageRegistration(UseManagedResourcesOnly:=True, AllowsBackgroundLoading:=True)> _
<InstalledProductRegistration("#110", "#112", "22.0.2.21115", IconResourceID:=400)> _
<ProvideMenuResource("Menus.ctmenu", 1)> _
<Guid(CommandsPackage.PackageGuidString)> _
<ProvideToolWindow(GetType(tbSolutionExplorer))> _
Public NotInheritable Class CommandsPackage
    Inherits AsyncPackage

    ''' <summary>
    ''' CommandsPackage GUID string.
    ''' </summary>
    Public Const PackageGuidString As String = "7822AB2D-D0DD-4551-9D7B-D9FFC16EF7BA"

    #Region "Package Members"

    ''' <summary>
    ''' Initialization of the package. This method is called right after the package is sited, so this is the place
    ''' where you can put all the initialization code that rely on services provided by VisualStudio.
    ''' </summary>
    ''' <param name="cancellationToken">A cancellation token to monitor for initialization cancellation, which can occur when VS is shutting down.</param>
    ''' <param name="progress">A provider for progress updates.</param>
    ''' <returns>A task representing the async work of package initialization, or an already completed task if there is none. Do not return null from this method.</returns>
    Protected Overrides Async Function InitializeAsync(cancellationToken As System.Threading.CancellationToken, progress As IProgress(Of ServiceProgressData)) As System.Threading.Tasks.Task

        ' Switch to the main thread.
        Await JoinableTaskFactory.SwitchToMainThreadAsync()

        ' Background loading is allowed, so InitializeAsync may start off the UI thread. Command
        ' setup therefore runs only after the switch to the main thread above. This package
        ' instance is passed along to the command setup.
        Await Commands.InitializeAsync(Me)

    End Function

#End Region 'Package Members

End Class
End Namespace
