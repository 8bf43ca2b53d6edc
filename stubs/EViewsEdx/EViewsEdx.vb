' Stand-in for EViews' EDX type library (EViewsEdx), which ships with EViews, the host program that
' loads the extension. It holds only the members that BrabeLorDatabaseManager and BrabeLorDatabase
' implement and the enum values that a caller names.
Namespace EViewsEdx

    Public Enum OpenCreateMode
        Open
    End Enum

    Public Enum ReadWriteMode
        Read
    End Enum

    Public Enum DbFormat
        Native
    End Enum

    Public Enum WriteType
        Overwrite
    End Enum

    ''' <summary>
    ''' Unlike the interop interfaces imported from the type library, these carry no ComImport or
    ''' Guid attribute, so they have none of the library's COM identity.
    ''' </summary>
    Public Interface IDatabaseManager
        Sub AdjustSearchNamePattern(ByRef objectIdPattern As String)
        Sub Close()
        Function ConfigurePreferences(server As String, username As String, password As String, ByRef prefs As String) As Boolean
        Function CopyDb(srcDatabaseId As String, destDatabaseId As String, server As String, username As String, password As String, overwrite As Boolean) As Boolean
        Function DeleteDb(databaseId As String, server As String, username As String, password As String) As Boolean
        Function GetAttributes(clientInfo As String) As Object
        Function GetDatabaseIds(server As String, username As String, password As String) As Object
        Function OpenDb(databaseId As String, oc_mode As OpenCreateMode, rw_mode As ReadWriteMode, server As String, username As String, password As String) As IDatabase
        Function ProposeName(ByRef objectId As String, destFormat As DbFormat, destFreqInfo As String) As Boolean
        Function RenameDb(srcDatabaseId As String, destDatabaseId As String, server As String, username As String, password As String) As Boolean
        Sub SetPreferences(prefs As String)
    End Interface

    Public Interface IDatabase
        Sub BeginWrite(label As String)
        Sub Close()
        Sub CopyObject(srcObjectId As String, ByRef destObjectId As String, Optional overwrite As Boolean = False)
        Sub DeleteObject(objectId As String)
        Function DoCommand(commandId As String, args As Object) As Object
        Sub EndWrite(reserved As Integer)
        Function GetAttributes() As Object
        Function GetCommandIds() As Object
        Sub ListObjectAttributes(ByRef attributeList As String, delim As String, ByRef scanForCustom As Boolean)
        Sub ReadObject(objectId As String, destFreqInfo As String, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object)
        Sub ReadObjectAttributes(objectId As String, destFreqInfo As String, ByRef attr As Object)
        Sub ReadObjects(objectIds As Object, destFreqInfo As Object, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object)
        Sub RenameObject(srcObjectId As String, destObjectId As String)
        Sub SearchAbort()
        Sub SearchByAttributes(searchExpression As String, attrNames As String)
        Function SearchByBrowser(browserArgs As Object, ByRef attrNames As String) As Object
        Function SearchNext(ByRef objectId As String, ByRef attr As Object) As Boolean
        Sub SetAttributes(attr As Object)
        Sub WriteObject(ByRef objectId As String, attr As Object, vals As Object, ids As Object, overwriteMode As WriteType)
        Sub WriteObjects(ByRef errors As Object, ByRef objectIds As Object, attr As Object, vals As Object, ids As Object, overwriteMode As WriteType)
    End Interface

End Namespace
