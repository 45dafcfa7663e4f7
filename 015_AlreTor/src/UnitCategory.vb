''' <summary>
''' Members take implicit values 0 to 7; reordering them changes every number.
''' </summary>
Public Enum UnitCategory
    None            ' Hiçbir birim kategorisiyle ilişkilendirilmemiş durum
    Length          ' Uzunluk (mm, cm, m, km vb.)
    Area            ' Alan (m², ft² vb.)
    Volume          ' Hacim (m³, L vb.)
    LinearWeight    ' Doğrusal kütle (kg/m, lb/yd vb.)
    Mass            ' Kütle (kg, lb vb.)
    Weight          ' Ağırlık (N, kgf, lbf vb.)
    SmallLength     ' Küçük uzunluklar
End Enum
