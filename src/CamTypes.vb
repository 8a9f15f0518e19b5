' Lists camera kinds; an unset CamTypes variable holds None, its zero value.
Imports System
Imports System.Xml.XPath
Imports System.Xml.Serialization


Public Enum CamTypes
    None
    Fixed
    Trafic
    Section
    Mobile
End Enum
 
