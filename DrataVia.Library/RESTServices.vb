' Declares an empty public class with strict, explicit, binary-comparison options on.
Option Compare Binary
Option Explicit On
Option Strict On


Public Class RESTServices

End Class
