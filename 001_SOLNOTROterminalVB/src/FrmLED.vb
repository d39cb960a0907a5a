''' <summary>
''' Declares the public class FrmLED, which has no members or behaviour here.
''' </summary>
Public Class FrmLED
End Class
