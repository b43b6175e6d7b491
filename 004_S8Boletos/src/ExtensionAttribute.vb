''' <summary>
''' Empty, non-inheritable attribute type visible only inside this assembly.
''' </summary>
Friend NotInheritable Class ExtensionAttribute
    Inherits System.Attribute
End Class
