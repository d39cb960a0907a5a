''' <summary>
''' Declares the public class FrmScan, which has no members or behaviour here.
''' </summary>
Public Class FrmScan
End Class
