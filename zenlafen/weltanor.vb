' Switches a fixed set of form controls on or off as a group. Disable_Controls turns every one of
' them off. Enable_Controls reads the installation directory and product name from the machine
' registry and turns on only the controls that fit the detected edition. Any error while doing so
' is logged, and the controls keep whatever state they had before the call.
Imports DbgTools
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports Ionic.Zip

Partial Public Class weltanor
    Inherits System.Windows.Forms.Form


    Public Sub Disable_Controls()
        NIF.Enabled = False
        CCF.Enabled = False
        AVH.Enabled = False
        SMGK.Enabled = False
        GKD.Enabled = False
        USS.Enabled = False
        AUA.Enabled = False
        Apply.Enabled = False
        active.Enabled = False
        updatebtn.Enabled = False
        collect.Enabled = False
        updateLocalBtn.Enabled = False
        ResetAUA.Enabled = False
    End Sub

    Public Sub Enable_Controls()
        Dim path As String
        Dim dbg As New DbgTools.dbgtool
        Dim ProductType As String = ""

        Try

            ' On a 64-bit system the keys are read under Wow6432Node, the 32-bit registry view.
            If Environment.Is64BitOperatingSystem Then
                path = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\Management Agent", "InstallationDirectory", Nothing)
            Else
                path = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\Management Agent", "InstallationDirectory", Nothing)
            End If

            ' InStr returns 0 when the path is missing (Nothing), so an absent value is treated as
            ' corporate, as is any path that lacks "ComputerSecurity".
            If InStr(path, "ComputerSecurity") Then
                ProductType = "consumer"
            Else
                ProductType = "corporate"
            End If


            Dim fsgui As String

            If Environment.Is64BitOperatingSystem Then
                fsgui = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\JalviBex GUI\PUB", "ProductName", Nothing)
            Else
                fsgui = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\JalviBex GUI\PUB", "ProductName", Nothing)
            End If
            ' ProductType always holds one of the two values here, so exactly one of the two
            ' branches runs.
            If ProductType = "consumer" Then

                NIF.Enabled = True
                CCF.Enabled = True
                ' In this edition AVH and AUA stay off and every other control is turned on.
                AVH.Enabled = False
                SMGK.Enabled = True
                GKD.Enabled = True
                USS.Enabled = True
                AUA.Enabled = False
                Apply.Enabled = True
                active.Enabled = True
                updatebtn.Enabled = True
                collect.Enabled = True
                updateLocalBtn.Enabled = True
                ResetAUA.Enabled = True

            End If

            If ProductType = "corporate" Then

                ' NIF is on only when the product name contains "Workstations". A missing name
                ' also gives 0, which leaves NIF off.
                If InStr(fsgui, "Workstations") = 0 Then
                    NIF.Enabled = False
                Else
                    NIF.Enabled = True
                End If
                ' CCF is the only control kept off in this edition.
                CCF.Enabled = False
                AVH.Enabled = True
                SMGK.Enabled = True
                GKD.Enabled = True
                USS.Enabled = True
                AUA.Enabled = True
                Apply.Enabled = True
                active.Enabled = True
                updatebtn.Enabled = True
                collect.Enabled = True
                updateLocalBtn.Enabled = True
                ResetAUA.Enabled = True

            End If

        Catch ex As Exception
            dbg.LogEx("Logfile.log", "Enable Controls", ex)
            dbg.LogEx("Logfile.log", "Enable Controls", ex)

        End Try
    End Sub

End Class  'end class
