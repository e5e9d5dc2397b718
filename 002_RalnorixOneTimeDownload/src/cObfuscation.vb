' Declares three attribute classes used as markers. Two carry no data, and the third, which is
' allowed only on an assembly and may repeat, keeps the purpose text passed to its constructor.
Imports System.Reflection


<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Method Or AttributeTargets.Field)> _
Friend Class ObfuscateAttribute : Inherits Attribute

End Class

<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Struct Or AttributeTargets.Method Or AttributeTargets.Field Or _
AttributeTargets.Parameter)> _
Friend Class DoNotObfuscateAttribute : Inherits Attribute

End Class

<AttributeUsage(AttributeTargets.Assembly, AllowMultiple:=True)> _
Friend Class ObfuscateBlockAttribute : Inherits Attribute
    Dim m_purpose As String
    Sub New(ByVal purpose As String)
        m_purpose = purpose
    End Sub
End Class
