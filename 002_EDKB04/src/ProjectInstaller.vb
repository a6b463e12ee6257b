Imports System.ComponentModel
Imports System.Configuration.Install

''' <summary>
''' Installs the service under the name EDKB04, running as LocalSystem. Username and Password stay
''' Nothing because LocalSystem needs no credentials.
''' </summary>
<RunInstaller(True)> Public Class ProjectInstaller
    Inherits Installer

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        'Das folgende Element ist für das Installationsprogramm erforderlich.
        InitializeComponent()

        'Fügen Sie Initialisierungscode hinter InitializeComponent() ein.

    End Sub

    'Installer überschreibt Dispose, um die Komponentenliste zu löschen.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Als Teil der Windows Form-Komponente erforderlich.
    'Kann mit Windows Form-Komponente geändert werden.
    'Nicht mit dem Code-Editor bearbeiten.
    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller

        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.DisplayName = "EDKB04"
        Me.ServiceInstaller1.ServiceName = "EDKB04"
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub

End Class
