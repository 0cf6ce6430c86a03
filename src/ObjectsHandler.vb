''' <summary>The type of Fireworks' shared field OH; no member is called yet.</summary>
Public Class ObjectsHandler
End Class
