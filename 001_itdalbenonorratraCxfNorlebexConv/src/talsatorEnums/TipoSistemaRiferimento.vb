Namespace talsatorEnums
''' <summary>
''' Members start at 1, so a zero-valued variable of this type matches none of them.
''' </summary>
Public Enum TipoSistemaRiferimento
    eCassini = 1
    eGaussBoaga = 2
    eWGS84 = 3
End Enum
End Namespace
