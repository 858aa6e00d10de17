Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports System.IO
Imports System.Reflection

''' <summary>
''' Registers the program as a Windows service that starts automatically and runs under LocalSystem.
''' The service name is chosen from text files placed beside the executing assembly. Install.txt, if
''' present, is used verbatim as the name. Otherwise porta.txt and port.txt each produce a prefixed
''' name, and port.txt wins when both exist because it is checked second. File contents are not
''' trimmed, so any trailing newline becomes part of the name.
''' </summary>
<RunInstaller(True)> Public Class MyProjectInstaller
    Inherits Installer

    Private serviceInstaller1 As ServiceInstaller
    Private processInstaller As ServiceProcessInstaller


    Public Sub New()
        Dim porta As String
        porta = ""

        If File.Exists(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\Install.txt") Then
            porta = File.ReadAllText(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\Install.txt")
        Else
            If File.Exists(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\porta.txt") Then
                porta = "Z-GATE ON PORT " & File.ReadAllText(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\porta.txt")
            End If
            ' Checked after porta.txt, so it overrides that name.
            If File.Exists(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\port.txt") Then
                porta = "xPort ON PORT " & File.ReadAllText(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\port.txt")
            End If
        End If

        ' Imposto il processInstaller con le impostazioni dell'account.  
        ' La Local System è l'impostazione predefinita del servizio.
        processInstaller = New ServiceProcessInstaller()
        serviceInstaller1 = New ServiceInstaller()

        processInstaller.Account = ServiceAccount.LocalSystem
        serviceInstaller1.StartType = ServiceStartMode.Automatic
        serviceInstaller1.ServiceName = porta
        serviceInstaller1.Description = "Programma di interfaccia con i rilevatori Valnotia"

        ' Both installers must be in Installers for the install framework to register the service
        ' and its account.
        Installers.Add(serviceInstaller1)
        Installers.Add(processInstaller)
    End Sub

End Class
