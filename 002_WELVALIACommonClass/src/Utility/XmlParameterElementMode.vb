' Three ways to write a parameter in XML, implicitly numbered 0 to 2.
Namespace Utility
    Public Enum XmlParameterElementMode
        Attribute   '屬性模式
        Element '元素模式
        ElementCDATA    '元素CDATA模式
    End Enum
End Namespace
