' Stand-in for the Interop Forms Toolkit's attribute, which no registry serves: it only marks the methods that a COM host may call.
Namespace Global.Microsoft.InteropFormTools

    <AttributeUsage(AttributeTargets.Method)> _
    Public NotInheritable Class InteropFormMethodAttribute
        Inherits Attribute
    End Class

End Namespace
