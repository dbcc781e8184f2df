' Contract for objects that save data into and load data from XmlDatabaseElement nodes.
Namespace Xml
  Public Interface IDbNode

    Sub SaveData(ByVal destination As XmlDatabaseElement, ByVal o As Object)

    Sub LoadData(ByVal source As XmlDatabaseElement)

  End Interface
End Namespace
