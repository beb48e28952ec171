' Stand-in for the data access library Entity Framework 4 (System.Data.Entity.dll): the types that the program names (EntityState, ObjectContext, ObjectSet, ObjectStateManager, EntityObject, EntityCollection, EntityConnection): EF4 can't load a model here and there is no server, so every database is a store of rows that all its contexts share, kept in a file (Almacen).
Imports System.Collections
Imports System.Data.Common
Imports System.Data.EntityClient
Imports System.Data.Objects.DataClasses
Imports System.Globalization
Imports System.IO
Imports System.Linq.Expressions
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Transactions
Imports System.Xml

Namespace System.Data

    Public Enum EntityState
        Detached = 1
        Unchanged = 2
        Added = 4
        Deleted = 8
    End Enum

End Namespace

Namespace System.Data.EntityClient

    ''' <summary>Connection of a context. Every operation of the context opens and closes it by itself, as in EF.</summary>
    Public Class EntityConnection
        Public ReadOnly Property State As ConnectionState = ConnectionState.Closed

        Public Sub Open()
            _State = ConnectionState.Open
        End Sub

        Public Sub Close()
            _State = ConnectionState.Closed
        End Sub
    End Class

End Namespace

Namespace System.Data.Objects

    ''' <summary>Mapping of an entity class: its set (table), key and columns (its scalar read/write properties not marked NotMapped).</summary>
    Friend Class Meta
        Private Shared ReadOnly Cache As New Dictionary(Of Type, Meta)
        Friend ReadOnly Tipo As Type
        Friend Conjunto As String
        Friend Clave As PropertyInfo
        Friend ReadOnly Columnas As PropertyInfo()
        Private ReadOnly Propiedades As New Dictionary(Of String, PropertyInfo)(StringComparer.OrdinalIgnoreCase)

        Private Sub New(t As Type)
            Tipo = t
            Conjunto = t.Name
            For Each p In t.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                Propiedades(p.Name) = p
            Next
            Columnas = Propiedades.Values.Where(Function(p) p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters.Length = 0 AndAlso
                (p.PropertyType.IsValueType OrElse p.PropertyType Is GetType(String) OrElse p.PropertyType Is GetType(Byte())) AndAlso
                Not p.IsDefined(GetType(ComponentModel.DataAnnotations.Schema.NotMappedAttribute), True)).ToArray
        End Sub

        Friend Shared Function De(t As Type) As Meta
            SyncLock Cache
                Dim m As Meta = Nothing
                If Not Cache.TryGetValue(t, m) Then
                    m = New Meta(t)
                    Cache.Add(t, m)
                End If
                Return m
            End SyncLock
        End Function

        Friend Function Propiedad(nombre As String) As PropertyInfo
            Return Propiedades(nombre)
        End Function

        Friend Function ClaveDe(e As Object) As Object
            Return Clave.GetValue(e)
        End Function

        Friend Function Valores(e As Object) As Object()
            Return Columnas.Select(Function(p) p.GetValue(e)).ToArray
        End Function

        Friend Function Copia(e As EntityObject) As EntityObject
            Dim c = CType(Activator.CreateInstance(Tipo), EntityObject)
            For Each p In Columnas
                p.SetValue(c, p.GetValue(e))
            Next
            Return c
        End Function

        ''' <summary>A row as the store's file keeps it: an element named by its set, with each column in an attribute (none when NULL).</summary>
        Friend Function AXml(e As EntityObject) As XElement
            Return New XElement(Conjunto, Columnas.Where(Function(p) p.GetValue(e) IsNot Nothing).Select(Function(p) New XAttribute(p.Name, Texto(p.GetValue(e)))))
        End Function

        Friend Function DeXml(x As XElement) As EntityObject
            Dim e = CType(Activator.CreateInstance(Tipo), EntityObject)
            For Each a In x.Attributes
                Dim p = Propiedad(a.Name.LocalName)
                p.SetValue(e, Valor(a.Value, If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType)))
            Next
            Return e
        End Function

        Private Shared Function Texto(v As Object) As String
            If TypeOf v Is Byte() Then Return Convert.ToBase64String(CType(v, Byte()))
            If TypeOf v Is Date Then Return XmlConvert.ToString(CDate(v), XmlDateTimeSerializationMode.RoundtripKind)
            If TypeOf v Is Double Then Return CDbl(v).ToString("R", CultureInfo.InvariantCulture)
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Valor(s As String, t As Type) As Object
            If t Is GetType(Byte()) Then Return Convert.FromBase64String(s)
            If t Is GetType(Date) Then Return XmlConvert.ToDateTime(s, XmlDateTimeSerializationMode.RoundtripKind)
            Return Convert.ChangeType(s, t, CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>Rows of one table, in key order (as a clustered primary key gives them).</summary>
    Friend Class Tabla
        Friend ReadOnly Filas As New SortedDictionary(Of Object, EntityObject)(Comparer(Of Object).Default)
        Friend UltimoId As Integer
        Friend Meta As Meta
    End Class

    ''' <summary>
    ''' One database: its tables, shared by every context opened on it in this process. A database is kept in a file (the one
    ''' its connection attaches, else Carpeta\server_catalog.xml), which SaveChanges and ExecuteStoreCommand write and a new
    ''' context reads again when another process has written it since; a new server's database starts from the seed of the
    ''' college's rows.
    ''' </summary>
    Friend Class Almacen
        Private Shared ReadOnly Bases As New Dictionary(Of String, Almacen)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly Tablas As New Dictionary(Of String, Tabla)(StringComparer.OrdinalIgnoreCase)
        ' Rows read from the file or the seed, by set, until a context reads that table.
        Private ReadOnly Leidas As New Dictionary(Of String, List(Of XElement))(StringComparer.OrdinalIgnoreCase)
        Private Fichero As String
        ' Time of the file when this process last read or wrote it.
        Private Fecha As Date

        ''' <summary>The folder of the databases' files.</summary>
        Friend Shared ReadOnly Property Carpeta As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "bdCOASVD")

        ''' <summary>The database, read again from its file when that has changed; with no Fichero it is kept in memory only, and with no Semilla a new one is empty.</summary>
        Friend Shared Function De(nombre As String, fichero As String, semilla As Boolean) As Almacen
            Dim a As Almacen = Nothing
            SyncLock Bases
                If Not Bases.TryGetValue(nombre, a) Then
                    a = New Almacen With {.Fichero = fichero}
                    Bases.Add(nombre, a)
                    If semilla AndAlso Not File.Exists(fichero) Then
                        Using s = GetType(Almacen).Assembly.GetManifestResourceStream("Semilla.xml")
                            a.Lee(XDocument.Load(s))
                        End Using
                    End If
                End If
            End SyncLock
            SyncLock a
                If a.Fichero IsNot Nothing AndAlso File.Exists(a.Fichero) AndAlso File.GetLastWriteTimeUtc(a.Fichero) <> a.Fecha Then
                    a.Lee(XDocument.Load(a.Fichero))
                    a.Fecha = File.GetLastWriteTimeUtc(a.Fichero)
                End If
            End SyncLock
            Return a
        End Function

        Private Sub Lee(x As XDocument)
            Tablas.Clear()
            Leidas.Clear()
            For Each g In x.Root.Elements.GroupBy(Function(e) e.Name.LocalName)
                Leidas.Add(g.Key, g.ToList)
            Next
        End Sub

        Friend Function Tabla(m As Meta) As Tabla
            SyncLock Me
                Dim t As Tabla = Nothing
                Dim nombre = m.Conjunto
                If Not Tablas.TryGetValue(nombre, t) Then
                    t = New Tabla With {.Meta = m}
                    Dim filas As List(Of XElement) = Nothing
                    If Leidas.TryGetValue(nombre, filas) Then
                        For Each e In filas.Select(Function(f) m.DeXml(f))
                            Dim k = m.ClaveDe(e)
                            t.Filas.Add(k, e)
                            If TypeOf k Is Integer Then t.UltimoId = Math.Max(t.UltimoId, CInt(k))
                        Next
                        Leidas.Remove(nombre)
                    End If
                    Tablas.Add(nombre, t)
                End If
                Return t
            End SyncLock
        End Function

        ''' <summary>Writes every table to the database's file.</summary>
        Friend Sub Guarda()
            SyncLock Me
                If Fichero Is Nothing Then Return
                Directory.CreateDirectory(Path.GetDirectoryName(Fichero))
                Documento().Save(Fichero)
                Fecha = File.GetLastWriteTimeUtc(Fichero)
            End SyncLock
        End Sub

        ''' <summary>Every row of the database, as its file holds them.</summary>
        Private Function Documento() As XDocument
            Return New XDocument(New XElement("BaseDatos", Tablas.Values.SelectMany(Function(t) t.Filas.Values.Select(Function(e) t.Meta.AXml(e))).
                Concat(Leidas.Values.SelectMany(Function(l) l))))
        End Function

        ' The transactions that have written to the database and have not ended.
        Private ReadOnly Transacciones As New HashSet(Of String)

        ''' <summary>Inside a TransactionScope, as the server does: the rows as they were before the transaction's first write come back if it rolls back.</summary>
        Friend Sub Enlista()
            Dim t = Transaction.Current
            If t Is Nothing Then Return
            SyncLock Me
                If Transacciones.Add(t.TransactionInformation.LocalIdentifier) Then
                    t.EnlistVolatile(New Deshacer With {.Almacen = Me, .Id = t.TransactionInformation.LocalIdentifier, .Antes = Documento()}, EnlistmentOptions.None)
                End If
            End SyncLock
        End Sub

        Private Sub Termina(id As String, antes As XDocument)
            SyncLock Me
                Transacciones.Remove(id)
                If antes IsNot Nothing Then
                    Lee(antes)
                    Guarda()
                End If
            End SyncLock
        End Sub

        Private Class Deshacer
            Implements IEnlistmentNotification
            Friend Almacen As Almacen, Id As String, Antes As XDocument

            Public Sub Prepare(p As PreparingEnlistment) Implements IEnlistmentNotification.Prepare
                p.Prepared()
            End Sub

            Public Sub Commit(e As Enlistment) Implements IEnlistmentNotification.Commit
                Almacen.Termina(Id, Nothing)
                e.Done()
            End Sub

            Public Sub Rollback(e As Enlistment) Implements IEnlistmentNotification.Rollback
                Almacen.Termina(Id, Antes)
                e.Done()
            End Sub

            Public Sub InDoubt(e As Enlistment) Implements IEnlistmentNotification.InDoubt
                Almacen.Termina(Id, Nothing)
                e.Done()
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' A unit of work over one database. Rows read are copied into the context (one object per key); changes reach the
    ''' store, and so the other contexts, only through SaveChanges, and ExecuteStoreCommand runs at once on the store; inside
    ''' a TransactionScope, what both wrote is undone if it rolls back.
    ''' </summary>
    Public Class ObjectContext
        Implements IDisposable

        Friend ReadOnly Almacen As Almacen
        Private ReadOnly Conjuntos As New Dictionary(Of String, Meta)(StringComparer.OrdinalIgnoreCase)
        ' Rows read from the store, per entity type and key (Unchanged or Deleted).
        Private ReadOnly Cargadas As New Dictionary(Of Type, Dictionary(Of Object, EntityObject))
        ' Objects to insert at the next SaveChanges.
        Private ReadOnly Nuevas As New List(Of EntityObject)
        ' Cascading deletes of the schema: parent set, child set, child's foreign key.
        Private ReadOnly Cascadas As New List(Of String())
        ' Last values read or saved of each row read, to find the changed columns.
        Private ReadOnly Originales As New Dictionary(Of EntityObject, Object())

        Public ReadOnly Property ObjectStateManager As ObjectStateManager
        Public ReadOnly Property Connection As EntityConnection

        ''' <summary>The database is the file the connection string (or its provider connection string) attaches, else its Initial Catalog on its Data Source.</summary>
        Public Sub New(connectionString As String)
            Dim cs As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            If cs.ContainsKey("provider connection string") Then cs.ConnectionString = CStr(cs("provider connection string"))
            Dim bd As Object = Nothing, servidor As Object = "", fichero As Object = Nothing
            If cs.TryGetValue("AttachDbFilename", fichero) Then
                Almacen = Almacen.De(CStr(fichero), CStr(fichero), False)
            ElseIf Not cs.TryGetValue("Initial Catalog", bd) AndAlso Not cs.TryGetValue("Database", bd) Then
                Almacen = Almacen.De(connectionString, Nothing, False)
            Else
                cs.TryGetValue("Data Source", servidor)
                Dim nombre = CStr(servidor).Split(","c)(0) & "_" & CStr(bd)
                Almacen = Almacen.De(nombre, Path.Combine(Almacen.Carpeta, String.Concat(nombre.Select(Function(c) If(Path.GetInvalidFileNameChars.Contains(c), "_"c, c))) & ".xml"), True)
            End If
            Connection = New EntityConnection
            ObjectStateManager = New ObjectStateManager(Me)
        End Sub

        Protected Function CreateObjectSet(Of T As EntityObject)(entitySetName As String, clave As String) As ObjectSet(Of T)
            Dim m = Meta.De(GetType(T))
            m.Conjunto = entitySetName
            m.Clave = m.Propiedad(clave)
            Conjuntos(entitySetName) = m
            Return New ObjectSet(Of T)(Me)
        End Function

        ''' <summary>Declares that deleting a row of padre deletes the rows of hija whose fk holds its key (ON DELETE CASCADE).</summary>
        Protected Sub Cascada(padre As String, hija As String, fk As String)
            Cascadas.Add({padre, hija, fk})
        End Sub

        Public Sub AddObject(entitySetName As String, entity As Object)
            Dim m = Conjuntos(entitySetName.Substring(entitySetName.LastIndexOf("."c) + 1))
            If Not m.Tipo.IsInstanceOfType(entity) Then Throw New ArgumentException("La entidad no es del conjunto " & entitySetName)
            Adjunta(CType(entity, EntityObject))
        End Sub

        Public Sub DeleteObject(entity As Object)
            ObjectStateManager.ChangeObjectState(entity, EntityState.Deleted)
        End Sub

#Region " Lectura"

        Private Function Mapa(t As Type) As Dictionary(Of Object, EntityObject)
            Dim d As Dictionary(Of Object, EntityObject) = Nothing
            If Not Cargadas.TryGetValue(t, d) Then
                d = New Dictionary(Of Object, EntityObject)
                Cargadas.Add(t, d)
            End If
            Return d
        End Function

        ''' <summary>The context's object for a stored row: the one already read, or a new copy.</summary>
        Private Function Materializa(m As Meta, clave As Object, fila As EntityObject) As EntityObject
            Dim d = Mapa(m.Tipo)
            Dim e As EntityObject = Nothing
            If Not d.TryGetValue(clave, e) Then
                e = m.Copia(fila)
                e.Contexto = Me
                e.Estado = EntityState.Unchanged
                d.Add(clave, e)
                Originales(e) = m.Valores(e)
                e.AlLeer()
            End If
            Return e
        End Function

        ''' <summary>The stored rows of a set, as a query returns them (not the ones still to insert).</summary>
        Friend Function Consulta(m As Meta) As List(Of EntityObject)
            Dim t = Almacen.Tabla(m)
            Dim filas As KeyValuePair(Of Object, EntityObject)()
            SyncLock Almacen
                filas = t.Filas.ToArray
            End SyncLock
            Return filas.Select(Function(f) Materializa(m, f.Key, f.Value)).ToList
        End Function

        ''' <summary>The row of a set with this key, or Nothing.</summary>
        Friend Function Busca(m As Meta, clave As Object) As EntityObject
            Dim e As EntityObject = Nothing
            If Mapa(m.Tipo).TryGetValue(clave, e) Then Return e
            Dim fila As EntityObject = Nothing
            SyncLock Almacen
                If Not Almacen.Tabla(m).Filas.TryGetValue(clave, fila) Then Return Nothing
            End SyncLock
            Return Materializa(m, clave, fila)
        End Function

        ''' <summary>Rows of set m whose reference fk leads to dueño, including the ones still to insert.</summary>
        Friend Function Relacionadas(m As Meta, dueño As EntityObject, fk As String) As List(Of EntityObject)
            Dim md = Meta.De(dueño.GetType)
            Dim clave = If(dueño.Estado = EntityState.Added, Nothing, md.ClaveDe(dueño))
            Dim pfk = m.Propiedad(fk)
            Return Consulta(m).Concat(Nuevas.Where(Function(n) m.Tipo.IsInstanceOfType(n))).
                Where(Function(e) e.Estado <> EntityState.Deleted AndAlso
                          (e.Referencia(fk) Is dueño OrElse (clave IsNot Nothing AndAlso Equals(pfk.GetValue(e), clave))) AndAlso
                          e.Resuelve(fk, md) Is dueño).ToList
        End Function

#End Region

#Region " Estado"

        ''' <summary>Adds an object, and the new objects it refers to, to the context as Added.</summary>
        Friend Sub Adjunta(e As EntityObject)
            If e.Contexto Is Me Then Return
            If e.Contexto IsNot Nothing Then Throw New InvalidOperationException("La entidad pertenece a otro contexto.")
            e.Contexto = Me
            e.Estado = EntityState.Added
            Nuevas.Add(e)
            For Each r In e.Referencias.Values.ToList
                If r IsNot Nothing AndAlso r.Contexto Is Nothing Then Adjunta(r)
            Next
            For Each c In e.Colecciones.Values.ToList
                For Each h In c.Pendientes.ToList
                    If h.Contexto Is Nothing Then Adjunta(h)
                Next
            Next
        End Sub

        Friend Sub CambiaEstado(e As EntityObject, estado As EntityState)
            If e.Contexto Is Nothing Then
                If estado = EntityState.Added Then Adjunta(e) : Return
                Throw New InvalidOperationException("La entidad no pertenece al contexto.")
            End If
            If e.Contexto IsNot Me Then Throw New InvalidOperationException("La entidad pertenece a otro contexto.")
            If e.Estado = estado Then Return
            Dim m = Meta.De(e.GetType)
            If e.Estado = EntityState.Added Then
                ' An object never saved has no row: deleting it just forgets it.
                Nuevas.Remove(e)
                Suelta(e)
                Return
            End If
            Select Case estado
                Case EntityState.Added
                    ' The object becomes a new row: the loaded rows related to it go with it, and its old row stays as it was.
                    For Each c In e.Colecciones.Values.ToList
                        For Each h In c.Objetos
                            h.Referencias(c.Fk) = e
                        Next
                    Next
                    Mapa(e.GetType).Remove(m.ClaveDe(e))
                    Originales.Remove(e)
                    e.Estado = EntityState.Added
                    Nuevas.Add(e)
                Case Else
                    e.Estado = estado
            End Select
        End Sub

        Private Shared Sub Suelta(e As EntityObject)
            e.Contexto = Nothing
            e.Estado = EntityState.Detached
        End Sub

#End Region

#Region " Escritura"

        ''' <summary>Deletes a stored row and, through the cascades, the rows that depend on it.</summary>
        Private Sub BorraFila(conjunto As String, clave As Object)
            If Not Almacen.Tabla(Conjuntos(conjunto)).Filas.Remove(clave) Then Return
            For Each c In Cascadas.Where(Function(x) String.Equals(x(0), conjunto, StringComparison.OrdinalIgnoreCase))
                Dim p = Conjuntos(c(1)).Propiedad(c(2))
                For Each h In Almacen.Tabla(Conjuntos(c(1))).Filas.Where(Function(f) Equals(p.GetValue(f.Value), clave)).Select(Function(f) f.Key).ToList
                    BorraFila(c(1), h)
                Next
            Next
        End Sub

        ''' <summary>Writes the context's changes to the store: deletes, then inserts (new rows get their identity key and the references to them their value), then updates of the changed columns.</summary>
        Public Function SaveChanges() As Integer
            Dim n = 0
            SyncLock Almacen
                Almacen.Enlista()
                Dim leidas = Cargadas.Values.SelectMany(Function(d) d.Values).ToList
                For Each e In leidas.Where(Function(x) x.Estado = EntityState.Deleted)
                    Dim m = Meta.De(e.GetType)
                    BorraFila(m.Conjunto, m.ClaveDe(e))
                    n += 1
                Next
                ' Identity: a key of 0, or one already taken, gets the next number of the table.
                Dim dados As New HashSet(Of String)
                For Each e In Nuevas
                    Dim m = Meta.De(e.GetType)
                    If m.Clave.PropertyType IsNot GetType(Integer) Then Continue For
                    Dim t = Almacen.Tabla(m)
                    Dim k = CInt(m.ClaveDe(e))
                    If k <= 0 OrElse t.Filas.ContainsKey(k) OrElse dados.Contains(m.Conjunto & "." & k) Then
                        k = t.UltimoId + 1
                        m.Clave.SetValue(e, k)
                    End If
                    t.UltimoId = Math.Max(t.UltimoId, k)
                    dados.Add(m.Conjunto & "." & k)
                Next
                For Each e In leidas.Concat(Nuevas)
                    For Each r In e.Referencias.Where(Function(x) x.Value IsNot Nothing AndAlso Nuevas.Contains(x.Value))
                        e.FijaClave(r.Key, r.Value)
                    Next
                Next
                For Each e In Nuevas
                    Dim m = Meta.De(e.GetType)
                    Dim t = Almacen.Tabla(m)
                    Dim k = m.ClaveDe(e)
                    If t.Filas.ContainsKey(k) Then Throw New InvalidOperationException("Infracción de la restricción PRIMARY KEY: clave duplicada en " & m.Conjunto & " (" & k.ToString & ").")
                    t.Filas.Add(k, m.Copia(e))
                    n += 1
                Next
                For Each e In leidas.Where(Function(x) x.Estado = EntityState.Unchanged)
                    Dim m = Meta.De(e.GetType)
                    Dim antes = Originales(e)
                    Dim ahora = m.Valores(e)
                    Dim cambiadas = Enumerable.Range(0, ahora.Length).Where(Function(i) Not Equals(antes(i), ahora(i)) AndAlso
                        Not (TypeOf ahora(i) Is Byte() AndAlso TypeOf antes(i) Is Byte() AndAlso CType(ahora(i), Byte()).SequenceEqual(CType(antes(i), Byte())))).ToList
                    If cambiadas.Count = 0 Then Continue For
                    Dim fila As EntityObject = Nothing
                    If Not Almacen.Tabla(m).Filas.TryGetValue(m.ClaveDe(e), fila) Then
                        Throw New InvalidOperationException("La instrucción de actualización, inserción o eliminación del almacén afectó a un número inesperado de filas (0).")
                    End If
                    For Each i In cambiadas
                        m.Columnas(i).SetValue(fila, ahora(i))
                    Next
                    n += 1
                Next
                ' Accept the changes.
                For Each e In leidas.Where(Function(x) x.Estado = EntityState.Deleted)
                    Mapa(e.GetType).Remove(Meta.De(e.GetType).ClaveDe(e))
                    Originales.Remove(e)
                    Suelta(e)
                Next
                For Each e In Nuevas
                    Mapa(e.GetType)(Meta.De(e.GetType).ClaveDe(e)) = e
                    e.Estado = EntityState.Unchanged
                Next
                Nuevas.Clear()
                For Each e In Cargadas.Values.SelectMany(Function(d) d.Values)
                    e.Estado = EntityState.Unchanged
                    Originales(e) = Meta.De(e.GetType).Valores(e)
                Next
                Almacen.Guarda()
            End SyncLock
            Return n
        End Function

#End Region

#Region " SQL"

        ''' <summary>Answers the queries that the program sends: SELECT of GETDATE() or of CONNECTIONPROPERTY('client_net_address').</summary>
        Public Function ExecuteStoreQuery(Of T)(commandText As String, ParamArray parameters() As Object) As IEnumerable(Of T)
            Dim s = Regex.Match(commandText, "^\s*SELECT\s+(?<expr>.+?)(\s+AS\s+\w+)?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not s.Success Then Throw New NotSupportedException(commandText)
            Dim expr = s.Groups("expr").Value.Trim
            Dim valor As Object
            If Regex.IsMatch(expr, "^GETDATE\(\s*\)$", RegexOptions.IgnoreCase) Then
                valor = Date.Now
            ElseIf Regex.IsMatch(expr, "^CONNECTIONPROPERTY\(\s*'client_net_address'\s*\)$", RegexOptions.IgnoreCase) Then
                ' The server runs in this process: SQL Server answers this for a connection from its own machine.
                valor = "<local machine>"
            Else
                Throw New NotSupportedException(commandText)
            End If
            Return {CType(valor, T)}
        End Function

        ''' <summary>Runs on the store at once the commands that the program sends: DELETE FROM table WHERE col={n} [AND col IS NULL]...</summary>
        Public Function ExecuteStoreCommand(commandText As String, ParamArray parameters() As Object) As Integer
            Dim s = Regex.Match(commandText, "^\s*DELETE\s+FROM\s+\[?(?<tabla>\w+)\]?\s+WHERE\s+(?<cond>.+?)\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not s.Success Then Throw New NotSupportedException(commandText)
            Dim m = Conjuntos(s.Groups("tabla").Value)
            Dim condiciones As New List(Of Func(Of EntityObject, Boolean))
            For Each c In Regex.Split(s.Groups("cond").Value, "\s+AND\s+", RegexOptions.IgnoreCase)
                Dim igual = Regex.Match(c, "^\[?(\w+)\]?\s*=\s*\{(\d+)\}$")
                Dim nulo = Regex.Match(c, "^\[?(\w+)\]?\s+IS\s+NULL$", RegexOptions.IgnoreCase)
                If igual.Success Then
                    Dim p = m.Propiedad(igual.Groups(1).Value)
                    Dim v = Convert.ChangeType(parameters(CInt(igual.Groups(2).Value)), If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType))
                    condiciones.Add(Function(f) Equals(p.GetValue(f), v))
                ElseIf nulo.Success Then
                    Dim p = m.Propiedad(nulo.Groups(1).Value)
                    condiciones.Add(Function(f) p.GetValue(f) Is Nothing)
                Else
                    Throw New NotSupportedException(commandText)
                End If
            Next
            SyncLock Almacen
                Almacen.Enlista()
                Dim claves = Almacen.Tabla(m).Filas.Where(Function(f) condiciones.All(Function(c) c(f.Value))).Select(Function(f) f.Key).ToList
                claves.ForEach(Sub(k) BorraFila(m.Conjunto, k))
                Almacen.Guarda()
                Return claves.Count
            End SyncLock
        End Function

#End Region

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Close()
        End Sub

    End Class

    Public Class ObjectStateManager
        Private ReadOnly Contexto As ObjectContext

        Friend Sub New(contexto As ObjectContext)
            Me.Contexto = contexto
        End Sub

        Public Sub ChangeObjectState(entity As Object, entityState As EntityState)
            Contexto.CambiaEstado(CType(entity, EntityObject), entityState)
        End Sub
    End Class

    ''' <summary>
    ''' Runs the LINQ queries of the sets with the meaning EF gives them in the database rather than .NET's: a NULL condition
    ''' is not true, comparing with Nothing is IS NULL, a column of a missing related row (an outer join) is NULL, and
    ''' strings compare without case, as the collation does.
    ''' </summary>
    Friend Class SemanticaSql
        Inherits ExpressionVisitor

        Protected Overrides Function VisitBinary(node As BinaryExpression) As Expression
            If (node.NodeType = ExpressionType.Equal OrElse node.NodeType = ExpressionType.NotEqual) AndAlso (EsNulo(node.Left) OrElse EsNulo(node.Right)) Then
                Dim l = Visit(node.Left)
                Dim r = Visit(node.Right)
                Dim c As Expression = If(node.NodeType = ExpressionType.Equal, Expression.Equal(l, r), Expression.NotEqual(l, r))
                Return If(node.Type Is c.Type, c, Expression.Convert(c, node.Type))
            End If
            Return MyBase.VisitBinary(node)
        End Function

        Private Shared Function EsNulo(e As Expression) As Boolean
            Return TypeOf e Is ConstantExpression AndAlso CType(e, ConstantExpression).Value Is Nothing
        End Function

        Protected Overrides Function VisitUnary(node As UnaryExpression) As Expression
            If node.NodeType = ExpressionType.Convert AndAlso node.Type Is GetType(Boolean) AndAlso node.Operand.Type Is GetType(Boolean?) Then
                Return Expression.Coalesce(Visit(node.Operand), Expression.Constant(False))
            End If
            Return MyBase.VisitUnary(node)
        End Function

        Protected Overrides Function VisitMember(node As MemberExpression) As Expression
            Dim objeto = Visit(node.Expression)
            Return SiNulo(objeto, node.Update(objeto))
        End Function

        Protected Overrides Function VisitMethodCall(node As MethodCallExpression) As Expression
            Dim objeto = Visit(node.Object)
            Dim args = Visit(node.Arguments)
            If node.Method.Name = "CompareString" AndAlso node.Method.DeclaringType.FullName = "Microsoft.VisualBasic.CompilerServices.Operators" Then
                Return Expression.Call(node.Method, args(0), args(1), Expression.Constant(True))
            End If
            Dim llamada = node.Update(objeto, args)
            If objeto IsNot Nothing Then Return SiNulo(objeto, llamada)
            If node.Method.DeclaringType Is GetType(Enumerable) AndAlso args.Count > 0 Then Return SiNulo(args(0), llamada)
            Return llamada
        End Function

        Private Shared Function SiNulo(objeto As Expression, acceso As Expression) As Expression
            If objeto Is Nothing OrElse objeto.Type.IsValueType OrElse TypeOf objeto Is ConstantExpression OrElse acceso.Type Is GetType(Void) Then Return acceso
            Return Expression.Condition(Expression.ReferenceEqual(objeto, Expression.Constant(Nothing, objeto.Type)), Expression.Default(acceso.Type), acceso)
        End Function
    End Class

    Friend Class Proveedor
        Implements IQueryProvider

        Friend Shared ReadOnly Instancia As New Proveedor
        Private Shared ReadOnly Memoria As IQueryProvider = New EnumerableQuery(Of Object)(New Object() {}).AsQueryable.Provider

        Friend Shared Function Ejecutable(expression As Expression) As Expression
            Return New SemanticaSql().Visit(expression)
        End Function

        Public Function CreateQuery(Of TElement)(expression As Expression) As IQueryable(Of TElement) Implements IQueryProvider.CreateQuery
            Return New Consulta(Of TElement)(expression)
        End Function

        Public Function CreateQuery(expression As Expression) As IQueryable Implements IQueryProvider.CreateQuery
            Dim t = expression.Type.GetInterfaces.Concat({expression.Type}).First(Function(i) i.IsGenericType AndAlso i.GetGenericTypeDefinition Is GetType(IEnumerable(Of ))).GetGenericArguments(0)
            Return CType(Activator.CreateInstance(GetType(Consulta(Of )).MakeGenericType(t), BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {expression}, Nothing), IQueryable)
        End Function

        Public Function Execute(Of TResult)(expression As Expression) As TResult Implements IQueryProvider.Execute
            Return Memoria.Execute(Of TResult)(Ejecutable(expression))
        End Function

        Public Function Execute(expression As Expression) As Object Implements IQueryProvider.Execute
            Return Memoria.Execute(Ejecutable(expression))
        End Function

        Friend Shared Function Enumera(Of T)(expression As Expression) As IEnumerator(Of T)
            Return Memoria.CreateQuery(Of T)(Ejecutable(expression)).GetEnumerator
        End Function
    End Class

    Friend Class Consulta(Of T)
        Implements IOrderedQueryable(Of T)

        Private ReadOnly _Expression As Expression

        Friend Sub New(expression As Expression)
            _Expression = expression
        End Sub

        Public ReadOnly Property Expression As Expression Implements IQueryable.Expression
            Get
                Return _Expression
            End Get
        End Property

        Public ReadOnly Property ElementType As Type Implements IQueryable.ElementType
            Get
                Return GetType(T)
            End Get
        End Property

        Public ReadOnly Property Provider As IQueryProvider Implements IQueryable.Provider
            Get
                Return Proveedor.Instancia
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Proveedor.Enumera(Of T)(_Expression)
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>A set (table) of a context: LINQ over its stored rows, AddObject, DeleteObject, Include.</summary>
    Public Class ObjectSet(Of T As EntityObject)
        Implements IQueryable(Of T)

        Private ReadOnly Contexto As ObjectContext
        ' The root of its queries: the stored rows, read when the query runs.
        Private ReadOnly Raiz As IQueryable(Of T)

        Friend Sub New(contexto As ObjectContext)
            Me.Contexto = contexto
            Raiz = New EnumerableQuery(Of T)(Filas())
        End Sub

        Private Iterator Function Filas() As IEnumerable(Of T)
            For Each e In Contexto.Consulta(Meta.De(GetType(T)))
                Yield CType(e, T)
            Next
        End Function

        Public Sub AddObject(entity As T)
            Contexto.Adjunta(entity)
        End Sub

        Public Sub DeleteObject(entity As T)
            Contexto.DeleteObject(entity)
        End Sub

        ''' <summary>Every navigation property reads through the context, so the related rows are there already.</summary>
        Public Function Include(Of TProperty)(path As Expression(Of Func(Of T, TProperty))) As ObjectSet(Of T)
            Return Me
        End Function

        Public ReadOnly Property ElementType As Type Implements IQueryable.ElementType
            Get
                Return GetType(T)
            End Get
        End Property

        Public ReadOnly Property Expression As Expression Implements IQueryable.Expression
            Get
                Return Raiz.Expression
            End Get
        End Property

        Public ReadOnly Property Provider As IQueryProvider Implements IQueryable.Provider
            Get
                Return Proveedor.Instancia
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Filas().GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace

Namespace System.Data.Objects.DataClasses

    ''' <summary>Base of the entity classes: the context it belongs to, its state and its navigation properties, which resolve through the keys.</summary>
    Public MustInherit Class EntityObject
        Implements ComponentModel.INotifyPropertyChanged
        Friend Contexto As ObjectContext
        Friend Estado As EntityState = EntityState.Detached
        ' Objects set through a navigation property, by foreign key; a new one has no key yet.
        Friend ReadOnly Referencias As New Dictionary(Of String, EntityObject)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Colecciones As New Dictionary(Of String, IColeccion)

        ''' <summary>Raised by each property's setter, which the build weaves (PropertyChanged.Fody).</summary>
        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>Runs when a stored row becomes an object of a context.</summary>
        Protected Friend Overridable Sub AlLeer()
        End Sub

        Friend Function Referencia(fk As String) As EntityObject
            Dim r As EntityObject = Nothing
            Referencias.TryGetValue(fk, r)
            Return r
        End Function

        ''' <summary>The object that foreign key fk leads to, of the class of md.</summary>
        Friend Function Resuelve(fk As String, md As Meta) As EntityObject
            Dim valor = Meta.De(Me.GetType).Propiedad(fk).GetValue(Me)
            Dim r = Referencia(fk)
            If r IsNot Nothing AndAlso (r.Estado = EntityState.Added OrElse r.Estado = EntityState.Detached OrElse Equals(md.ClaveDe(r), valor)) Then Return r
            If valor Is Nothing OrElse Contexto Is Nothing Then Return Nothing
            Return Contexto.Busca(md, valor)
        End Function

        Friend Sub FijaClave(fk As String, r As EntityObject)
            Meta.De(Me.GetType).Propiedad(fk).SetValue(Me, If(r Is Nothing, Nothing, Meta.De(r.GetType).ClaveDe(r)))
        End Sub

        Friend Sub FijaReferencia(fk As String, valor As EntityObject)
            Referencias(fk) = valor
            FijaClave(fk, valor)
            If valor Is Nothing Then Return
            If Contexto IsNot Nothing AndAlso valor.Contexto Is Nothing Then Contexto.Adjunta(valor)
            If Contexto Is Nothing AndAlso valor.Contexto IsNot Nothing Then valor.Contexto.Adjunta(Me)
        End Sub

        Protected Function Referencia(Of T As EntityObject)(fk As String) As T
            Return CType(Resuelve(fk, Meta.De(GetType(T))), T)
        End Function

        Protected Function Coleccion(Of T As EntityObject)(fk As String) As EntityCollection(Of T)
            Dim c As IColeccion = Nothing
            Dim nombre = GetType(T).Name & "." & fk
            If Not Colecciones.TryGetValue(nombre, c) Then
                c = New EntityCollection(Of T)(Me, fk)
                Colecciones.Add(nombre, c)
            End If
            Return CType(c, EntityCollection(Of T))
        End Function
    End Class

    Friend Interface IColeccion
        ReadOnly Property Fk As String
        ReadOnly Property Pendientes As IEnumerable(Of EntityObject)
        Function Objetos() As List(Of EntityObject)
    End Interface

    ''' <summary>The rows related to an object through a foreign key of theirs (the "many" side); as a list, a grid can add and remove rows.</summary>
    Public Class EntityCollection(Of T As EntityObject)
        Implements ICollection(Of T), IList, IColeccion

        Private ReadOnly Dueño As EntityObject
        Private ReadOnly _Fk As String
        ' Added while the owner belonged to no context.
        Private ReadOnly _Pendientes As New List(Of T)

        Friend Sub New(dueño As EntityObject, fk As String)
            Me.Dueño = dueño
            _Fk = fk
        End Sub

        Private ReadOnly Property Fk As String Implements IColeccion.Fk
            Get
                Return _Fk
            End Get
        End Property

        Private ReadOnly Property Pendientes As IEnumerable(Of EntityObject) Implements IColeccion.Pendientes
            Get
                Return _Pendientes
            End Get
        End Property

        Private Function Objetos() As List(Of EntityObject) Implements IColeccion.Objetos
            Return Elementos.Cast(Of EntityObject).ToList
        End Function

        Private Function Elementos() As List(Of T)
            If Dueño.Contexto Is Nothing Then Return _Pendientes.Where(Function(x) x.Referencia(_Fk) Is Dueño).ToList
            Return Dueño.Contexto.Relacionadas(Meta.De(GetType(T)), Dueño, _Fk).Cast(Of T).ToList
        End Function

        ''' <summary>Reads the related rows into the context.</summary>
        Public Sub Load()
            Elementos()
        End Sub

        Public Sub Add(item As T) Implements ICollection(Of T).Add
            If Dueño.Contexto Is Nothing AndAlso Not _Pendientes.Contains(item) Then _Pendientes.Add(item)
            item.FijaReferencia(_Fk, Dueño)
        End Sub

        Public Function Remove(item As T) As Boolean Implements ICollection(Of T).Remove
            If Not Elementos.Contains(item) Then Return False
            _Pendientes.Remove(item)
            item.FijaReferencia(_Fk, Nothing)
            ' A new row that leaves the collection is not saved.
            If item.Estado = EntityState.Added Then item.Contexto.CambiaEstado(item, EntityState.Deleted)
            Return True
        End Function

        Public Sub Clear() Implements ICollection(Of T).Clear, IList.Clear
            For Each x In Elementos()
                Remove(x)
            Next
        End Sub

        Public Function Contains(item As T) As Boolean Implements ICollection(Of T).Contains
            Return Elementos.Contains(item)
        End Function

        Public Sub CopyTo(array() As T, arrayIndex As Integer) Implements ICollection(Of T).CopyTo
            Elementos.CopyTo(array, arrayIndex)
        End Sub

        Public ReadOnly Property Count As Integer Implements ICollection(Of T).Count, ICollection.Count
            Get
                Return Elementos.Count
            End Get
        End Property

        Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of T).IsReadOnly, IList.IsReadOnly, IList.IsFixedSize
            Get
                Return False
            End Get
        End Property

        Private Property Item(index As Integer) As Object Implements IList.Item
            Get
                Return Elementos()(index)
            End Get
            Set(value As Object)
                Throw New NotSupportedException
            End Set
        End Property

        Private Function Add1(value As Object) As Integer Implements IList.Add
            Add(CType(value, T))
            Return IndexOf(value)
        End Function

        Private Sub Insert(index As Integer, value As Object) Implements IList.Insert
            Throw New NotSupportedException
        End Sub

        Private Function Contains1(value As Object) As Boolean Implements IList.Contains
            Return IndexOf(value) >= 0
        End Function

        Private Function IndexOf(value As Object) As Integer Implements IList.IndexOf
            Return Elementos.IndexOf(TryCast(value, T))
        End Function

        Private Sub Remove1(value As Object) Implements IList.Remove
            Remove(CType(value, T))
        End Sub

        Private Sub RemoveAt(index As Integer) Implements IList.RemoveAt
            Remove(Elementos()(index))
        End Sub

        Private Sub CopyTo1(array As Array, index As Integer) Implements ICollection.CopyTo
            CType(Elementos(), ICollection).CopyTo(array, index)
        End Sub

        Private ReadOnly Property SyncRoot As Object Implements ICollection.SyncRoot
            Get
                Return Me
            End Get
        End Property

        Private ReadOnly Property IsSynchronized As Boolean Implements ICollection.IsSynchronized
            Get
                Return False
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Elementos.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
