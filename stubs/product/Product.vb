' Stand-in for an installed JalviBex product, which this machine lacks (see README).
' "mono ProductStub.exe corporate|consumer FOLDER" lays out in FOLDER\JalviBex the folders and
' placeholder files, and in the registry at MONO_REGISTRY_PATH the values and Running services,
' that the debugging tools read, back up, swap and clean. The product's ProgramData part goes
' where the tools look for it (CommonApplicationData\JalviBex).
Imports System.IO
Imports Microsoft.Win32

Public Module Product
    Private Const Software As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\"

    Function Main(args As String()) As Integer
        If args.Length <> 2 OrElse (args(0) <> "corporate" AndAlso args(0) <> "consumer") Then
            Console.Error.WriteLine("usage: ProductStub.exe corporate|consumer FOLDER")
            Return 2
        End If
        Console.WriteLine(Lay(args(0), args(1)))
        Return 0
    End Function

    ''' <summary>Lays out the edition's install and returns its root folder.</summary>
    Public Function Lay(edition As String, folder As String) As String
        Dim root = Path.Combine(Path.GetFullPath(folder), "JalviBex")
        Dim consumer = edition = "consumer"
        ' Consumer programs sit in apps\ComputerSecurity; AV handler, AUA and logs in the root.
        Dim programs = If(consumer, Path.Combine(root, "apps", "ComputerSecurity"), root)
        Dim nif = If(consumer, Path.Combine(root, "apps", "CCF_Scanning"), Path.Combine(root, "NIF", "bin"))

        Placeholders(nif, "fsni32.sys", "fsni64.sys", "fsnixp32.sys", "fsnixp64.sys")
        Placeholders(Path.Combine(programs, "Anti-Virus"), "fssm32.exe", "fsgk32.exe", "fsusscr.dll")
        Placeholders(Path.Combine(programs, "Anti-Virus", "minifilter"), "fsgk.sys")
        Placeholders(Path.Combine(root, "Anti-Virus"), "fsav32.exe", "upd_fsav32.exe")
        Placeholders(Path.Combine(root, "Anti-Virus", "minifilter"), "gkdbgs00.log", "gkdbgs01.log")
        Placeholders(Path.Combine(root, "FSAUA", "program"), "fsaua.cfg")
        Placeholders(Path.Combine(root, "Common", "Spool"), "job.spl")
        Placeholders(Path.Combine(root, "FSAUS.PM", "Data", "db"), "fsaus.db")
        Placeholders(Path.Combine(root, "FSAUS.PM", "Data", "misc"), "resources_tbl", "presentations")
        Dim cache = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "JalviBex")
        For Each name In {"content", "header", "segmentation_rules", "installation_status"}
            Placeholders(Path.Combine(root, "FSAUA", name), name & ".dat")
            Placeholders(Path.Combine(cache, "FSAUA", name), name & ".dat")
        Next
        Placeholders(Path.Combine(cache, "Logs", "FSAUA"), "fsaua.log")
        Diagnostics(Path.Combine(root, If(consumer, "diagnostics", "common")))

        Registry.SetValue(Software & "PrilaNix\JalviBex\Management Agent", "InstallationDirectory",
                          Path.Combine(programs, "Management Agent"))
        If consumer Then
            Registry.SetValue(Software & "JalviBex\CCF", "InstallationFolder", root & Path.DirectorySeparatorChar)
        Else
            Registry.SetValue(Software & "PrilaNix\JalviBex", "InstallationRootDirectory", root)
        End If
        Registry.SetValue(Software & "PrilaNix\JalviBex\JalviBex GUI\PUB", "ProductName",
                          If(consumer, "JalviBex Internet Security", "JalviBex Anti-Virus for Workstations"))
        Registry.SetValue(Software & "PrilaNix\JalviBex\FSAVCSIN", "CurrentVersion", "10.00")
        For Each service In {"fsgkhs", "fshoster", "fsma", "JalviBex Gatekeeper"}
            Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\" & service, "Status", "Running")
        Next
        Return root
    End Function

    Private Sub Placeholders(folder As String, ParamArray names As String())
        Directory.CreateDirectory(folder)
        For Each name In names
            File.WriteAllText(Path.Combine(folder, name), "original " & name & vbLf)
        Next
    End Sub

    ' fsdiag.exe: an executable that appends a line to fsdiag.ran beside it each time it runs.
    Private Sub Diagnostics(folder As String)
        Directory.CreateDirectory(folder)
        Dim tool = Path.Combine(folder, "fsdiag.exe")
        File.WriteAllText(tool, "#!/bin/sh" & vbLf & "date >> '" & Path.Combine(folder, "fsdiag.ran") & "'" & vbLf)
        If Environment.OSVersion.Platform = PlatformID.Unix Then Process.Start("chmod", "+x """ & tool & """").WaitForExit()
    End Sub
End Module
