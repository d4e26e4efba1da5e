''' <summary>
''' Converter.OutputFormat numbers by name. HTML is the number that Converter reads as HTML.
''' </summary>
Public Enum OutputType
    html = 226
End Enum
