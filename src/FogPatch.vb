''' <summary>
''' Declares an empty class that holds no fields and defines no members.
''' </summary>
Public Class FogPatch

End Class
