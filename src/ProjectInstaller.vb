Imports System.ComponentModel
Imports System.Configuration.Install

''' <summary>
''' RunInstaller(True) lets InstallUtil find and run this installer.
''' </summary>
<RunInstaller(True)> Public Class ProjectInstaller

    Public Sub New()
        MyBase.New()

        InitializeComponent()

    End Sub
End Class
