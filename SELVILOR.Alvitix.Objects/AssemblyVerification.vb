''' <summary>
''' Abstract base whose concrete subclasses must each supply an integer through GetPublishId.
''' </summary>
Public MustInherit Class AssemblyVerification

  Public MustOverride Function GetPublishId() As Integer

End Class
