''' <summary>
''' Declares an empty public class with no members, state or behaviour.
''' </summary>
Public Class Kundendisplay

End Class
