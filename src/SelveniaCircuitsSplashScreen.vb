''' <summary>
''' Declares a public class; this body adds no members of its own.
''' </summary>
Public Class SelveniaCircuitsSplashScreen

End Class
