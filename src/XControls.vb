''' <summary>The script's controls helper. Fireworks creates it in loadMod; no member is called yet.</summary>
Public Class XControls
End Class
