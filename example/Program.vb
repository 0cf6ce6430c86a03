' The example: plays the game's host for Fireworks over the stand-in game in stubs/. It runs in
' its own folder as the game folder, and reads actions from standard input, one a line.

''' <summary>The mods-list script: answers "add" with "added".</summary>
Public Class ModsList
    Inherits Script

    Sub New()
        GUID = New Guid("54934b85-ffff-ffff-ffff-1051db2f6b29")
        BindScriptCommand("add", AddressOf add)
    End Sub

    Private Sub add(ByVal sender As Script, ByVal Parameter As ObjectCollection)
        Host.Print("mods list: added " & CStr(Parameter(1)))
        SendScriptCommand(CStr(Parameter(0)), "added")
    End Sub
End Class

Public Module Program
    Public modsList As ModsList
    Public script As Fireworks

    Sub Main()
        Start()
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Act(line)
            line = Console.ReadLine()
        End While
    End Sub

    ''' <summary>A new world in the game folder, with the mods list and Fireworks started.</summary>
    Public Sub Start()
        IO.Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        Host.Reset()
        modsList = New ModsList
        Host.Start(modsList)
        script = New Fireworks
        Host.Start(script)
    End Sub

    Public Sub Act(ByVal line As String)
        Host.Print("> " & line)
        Dim w() As String = (line.Trim & " ").Split(" "c)
        Select Case w(0).ToLower
            Case "wait"
                Host.Run(CInt(w(1)))
            Case "key"
                Host.KeyDown([Enum].Parse(GetType(Keys), w(1), True))
                Host.KeyUp([Enum].Parse(GetType(Keys), w(1), True))
            Case "hold"
                If IsNumeric(w(1)) Then Host.GameKeysHeld.Add(CInt(w(1))) Else Host.KeyDown([Enum].Parse(GetType(Keys), w(1), True))
            Case "release"
                If IsNumeric(w(1)) Then Host.GameKeysHeld.Remove(CInt(w(1))) Else Host.KeyUp([Enum].Parse(GetType(Keys), w(1), True))
            Case "command"
                modsList.SendScriptCommand(script.GUID.ToString, w(1))
            Case "console"
                Host.ConsoleCommand(line.Trim.Substring(8))
            Case "camera"
                Game.CurrentCamera.Heading = w(1)
                Game.CurrentCamera.Rotation = New Vector3(w(2), 0, 0)
            Case "weapon"
                Host.GiveWeapon(Game.LocalPlayer.Character, w(1))
            Case "shoot"
                Game.LocalPlayer.Character.Shooting = (w(1) = "on")
            Case "ped"
                ' ped WEAPON TYPE [shoots] [spots]: a ped 5 m from the player.
                Dim p As New Ped(Game.LocalPlayer.Character.Position + New Vector3(5, 0, 0))
                p.PedType = CInt(w(2))
                p.Shooting = line.Contains(" shoots")
                p.SpotsPlayer = line.Contains(" spots")
                Host.GiveWeapon(p, w(1))
            Case "network"
                Host.NetworkSession = (w(1) = "on")
            Case "frame"
                Host.PrintFrame = True
                Host.Run(0)
            Case ""
            Case Else
                Host.Print("unknown action: " & line)
        End Select
    End Sub
End Module
