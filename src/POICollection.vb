''' <summary>
''' A List of POI that also carries the source file name, which every importer here opens, plus
''' group, description, text and image metadata that start empty or as Nothing. Each AddPOI overload
''' builds a POI and appends it. One takes only coordinates and a description, one stores an integer
''' id as the Guid string, and one sets every field, with Status defaulting to unchanged. The Add
''' and Clear overloads only forward to List. The second constructor copies the given list's items
''' into the new collection.
''' </summary>
Public Class POICollection
   Inherits System.Collections.Generic.List(Of POI)

   Private _filename As String = String.Empty
   Public Property FileName() As String
       Get
           Return _filename
       End Get
       Set(ByVal value As String)
           _filename = value
       End Set
   End Property

   Private _groupid As String = String.Empty
   Public Property GroupID() As String
       Get
           Return _groupid
       End Get
       Set(ByVal value As String)
           _groupid = value
       End Set
   End Property

   Private _description As String = String.Empty
   Public Property Description() As String
       Get
           Return _description
       End Get
       Set(ByVal value As String)
           _description = value
       End Set
   End Property

   Private _text As String = String.Empty
   Public Property Text() As String
       Get
           Return _text
       End Get
       Set(ByVal value As String)
           _text = value
       End Set
   End Property

   Public imgBytes As Byte() = Nothing

   Private _groupInfo As POIGroup
   Public Property GroupInfo() As POIGroup
       Get
           Return _groupInfo
       End Get
       Set(ByVal value As POIGroup)
           _groupInfo = value
       End Set
   End Property

   Public Sub New()
       MyBase.New()
   End Sub
   Public Sub New(ByVal pois As List(Of POI))
       MyBase.New(pois)
   End Sub

   Public Overloads Sub Add(ByVal item As POI)
       MyBase.Add(item)
   End Sub

   Public Sub AddPOI(ByVal longitude As Double, ByVal latitude As Double, ByVal description As String)
       Dim newPOI As New POI
       newPOI.Longitude = longitude
       newPOI.Latitude = latitude
       newPOI.Description = description
       Add(newPOI)
   End Sub

   Public Sub AddPOI(ByVal id As Integer, ByVal longitude As Double, ByVal latitude As Double, ByVal description As String)
       Dim newPOI As New POI
       newPOI.Guid = CStr(id)
       newPOI.Longitude = longitude
       newPOI.Latitude = latitude
       newPOI.Description = description
       Add(newPOI)
   End Sub

   Public Sub AddPOI(ByVal longitude As Double, ByVal latitude As Double, ByVal description As String, address As String, city As String, country As String, email As String, addinfo As String, phonenumber As String, zipcode As String, guid As String, GroupID As String, Optional status As PoiItemStatus = PoiItemStatus.unchanged)
       Dim newPOI As New POI
       newPOI.Longitude = longitude
       newPOI.Latitude = latitude
       newPOI.Description = description
       newPOI.Address = address
       newPOI.City = city
       newPOI.Country = country
       newPOI.EMail = email
       newPOI.AddInfo = addinfo
       newPOI.PhoneNumber = phonenumber
       newPOI.Zipcode = zipcode
       newPOI.Guid = guid
       newPOI.GroupId = GroupID
       newPOI.Status = status
       Add(newPOI)
   End Sub
   Public Overloads Sub Clear()
       MyBase.Clear()
   End Sub
End Class
