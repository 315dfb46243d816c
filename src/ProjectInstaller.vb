Imports System.ComponentModel
Imports System.Configuration.Install

''' <summary>
''' Used by the installer to register the service as LocalSystem, started automatically.
''' </summary>
<RunInstaller(True)> Public Class ProjectInstaller

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add initialization code after the call to InitializeComponent

    End Sub

End Class
