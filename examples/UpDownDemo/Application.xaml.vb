''' <summary>
''' Application class of the demo program, with no members declared in its body.
''' </summary>
Class Application

End Class
