''' <summary>
''' Values are implicit, counting from DCIEM_Ft at 0.
''' </summary>
Public Enum TableFamily
    ''' <summary>
    ''' Decompression family derived from the Canadian Forces Dive Manual, 4th edition (DCIEM), Imperial units (Feet, Fath)
    ''' </summary>
    DCIEM_Ft

    ''' <summary>
    ''' Decompression family derived from the Canadian Forces Dive Manual, 4th edition (DCIEM), Metric units (Meters, Bar)
    ''' </summary>
    DCIEM_M

    ''' <summary>
    ''' Decompression family derived from Sports   
    ''' </summary>
    McDermott

    ''' <summary>
    ''' Decompression family derived from French Marine (Comex ou Barracuda ou Air Liquid ou ...)
    ''' </summary>
    MT92

    ''' <summary>
    ''' Decompression family derived from the Royal Norwegian Navy
    ''' </summary>
    Norwegian

    ''' <summary>
    ''' Decompression family derived from the US Navy
    ''' </summary>
    USN
    ''' <summary>
    ''' None takes the value 6. Adding a member above it shifts None, Chamber and Saturation.
    ''' </summary>
    None

    ''' <summary>
    ''' TREATMENT
    ''' </summary>

    Chamber

    ''' <summary>
    ''' SATURATION
    ''' </summary>
    Saturation
End Enum
