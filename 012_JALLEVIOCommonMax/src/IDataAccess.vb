' Generic data-access contract: listing, lookup by numeric ID, counting, and add, remove and
' update of entities.
Imports System.Collections.Generic

Public Interface IDataAccess(Of T)
    Function GetAll() As IEnumerable(Of T)
    Function GetById(ByVal Id As Long) As T
    Function GetCount() As Long
    Sub Add(ByVal NewEntity As T)
    Sub Remove(ByVal data As T)
    Sub Update(ByVal Entiry As T)
End Interface
