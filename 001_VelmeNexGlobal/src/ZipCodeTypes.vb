''' <summary>
''' Kinds of zip code, stored as the integers 0 to 3 in zip_Type.
''' </summary>
Public Enum ZipCodeTypes
    Normal
    PostOffice
    LargeCorporation
    Military
End Enum
