''' <summary>
''' Declares an empty Windows form class with no members or behaviour.
''' </summary>
Public Class Form1

End Class
