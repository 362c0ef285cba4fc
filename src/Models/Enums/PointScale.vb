' Point scale choices, numbered 0 to 4 in declaration order.
Namespace Models.Enums

    Public Enum PointScale
        Fibonacci
        Linear
        TShirt
        Powers
        Custom
    End Enum

End Namespace
