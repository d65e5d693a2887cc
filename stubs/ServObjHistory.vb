' Stand-in for the server objects' module whose values SAFServFunctions.SortAndUnique.vb imports.
Namespace Mellaria.SAF

    Public Module ServObjHistory

        ' Object attribute: the table of the object.
        Public Const SAFIndexTable As SAFTypeLib.ISAFObjectAttributeEnum = CType(101, SAFTypeLib.ISAFObjectAttributeEnum)
        ' Object attribute: True for a new record.
        Public Const SAFNew As SAFTypeLib.ISAFObjectAttributeEnum = CType(102, SAFTypeLib.ISAFObjectAttributeEnum)
        ' The language that texts are translated into.
        Public Const SAFCode As SAFTypeLib.SAFLanguageEnum = SAFTypeLib.SAFLanguageEnum.SL_ENG

    End Module

End Namespace
