Option Explicit On

Partial Class Fireworks
    Partial Private Class TFireworks
        ''' <summary>The projectile's speed in flight, along flightDir.</summary>
        Const flightSpeed As Single = 30.0

        ''' <summary>
        ''' Called by general_tick every tick. A lit fuse launches after prelaunchTime, a flight
        ''' explodes after flightTime, and afterExplosionLifeTime later the firework is finished.
        ''' A firework that is not lit does nothing.
        ''' </summary>
        Sub tick()
            If fuseOnFire Then
                fuseLight.Position = launcher.Position
                If Now.Subtract(timerPrelaunch).TotalMilliseconds > prelaunchTime Then
                    launch()
                End If
            ElseIf launched AndAlso Not exploded Then
                If Now.Subtract(timerPropelerOn).TotalMilliseconds < propelerOnTime Then
                    projectile.Velocity = flightDir * flightSpeed
                End If
                If Now.Subtract(timerFlight).TotalMilliseconds > flightTime Then
                    explode()
                End If
            ElseIf exploded AndAlso Now.Subtract(timerLifetime).TotalMilliseconds > afterExplosionLifeTime Then
                finish()
            End If
        End Sub

        Private Sub explode()
            If soundID_Flight > -1 Then
                SomeNativeCalls.stopSound(soundID_Flight)
            End If
            If flightFXID > -1 Then
                GTA.Native.Function.Call("STOP_PTFX", flightFXID)
            End If
            SomeNativeCalls.playSoundFromObject(explosionSound, projectile, -1)
            GTA.Native.Function.Call("PLAY_OBJECT_ANIM", projectile, sExplodeAnim, animSet.Name, animSpeed)
            If Not explosionPTFX = "" Then
                SomeNativeCalls.startPTFXOnObject(explosionPTFX, projectile, Vector3.Zero, Vector3.Zero, explosionFXSize)
            End If
            exploded = True
            timerLifetime = Now
        End Sub
    End Class
End Class
