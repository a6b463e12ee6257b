<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EDKB04OP
    Inherits System.ServiceProcess.ServiceBase

    'Die Dispose-Methode überschreibt die Dispose-Methode der Basisklasse, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Die Hauptstartmethode des Windows-Dienstes.
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        System.ServiceProcess.ServiceBase.Run(New System.ServiceProcess.ServiceBase() {New EDKB04OP})
    End Sub

    ' Wird vom Visual-Studio-Designer benötigt.
    ' Kann mit dem Visual-Studio-Designer verändert werden.
    ' Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "Service1"
    End Sub

    ' Erforderlich für den Windows Form Designer
    Private components As System.ComponentModel.IContainer


End Class
