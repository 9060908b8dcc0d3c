' Base for typed settings classes that store values by string key, with one cached instance per
' concrete subclass. Subclasses read and write through the protected GetValue, SetValue and
' DeleteValue methods. Optional group keys prefix a key, so related entries can later be removed
' together. AutomaticApplicationSettings works directly on IsolatedStorageSettings.
' ManualApplicationSettings works on an in-memory copy that only reaches isolated storage when
' Save runs.
Imports System.IO.IsolatedStorage

''' <summary>
''' Rappresenta il bag di proprietà utilizzate dell'applicazione
''' </summary>
Public MustInherit Class ApplicationSettings
    
    ''' <summary>
    ''' Keyed by the concrete subclass type, so each subclass shares a single instance across all
    ''' GetInstance calls.
    ''' </summary>
    Private Shared ReadOnly vInstances As New Dictionary(Of Type, ApplicationSettings)

    Public Shared Function GetInstance(Of T As ApplicationSettings)() As T
        Dim TypeRef = GetType(T)
        Dim Settings As ApplicationSettings
        Dim Value As T

        If vInstances.TryGetValue(TypeRef, Settings) Then
            Value = DirectCast(Settings, T)
        Else
            ' Built on first request; the subclass must offer a parameterless constructor for
            ' Activator to create it.
            Value = Activator.CreateInstance(Of T)()
            vInstances.Add(TypeRef, Value)
        End If

        Return Value
    End Function

    #Region "Backing Store"

    Private vStore As IDictionary(Of String, Object)

    Protected Sub New(Store As IDictionary(Of String, Object))
        Me.vStore = Store
    End Sub

    Protected ReadOnly Property Store As IDictionary(Of String, Object)
        Get
            Return Me.vStore
        End Get
    End Property

    #End Region

    #Region "Read/Write Storage"

    Protected Sub SetValue(Of T)(Key As String, Value As T)
        Me.vStore(Key) = Value
    End Sub

    Protected Sub SetValue(Of T)(Key As String, Value As T, ParamArray GroupKeys As String())
        ' Joins the group keys with "-" and appends the key. For example, Key "Color" with groups
        ' "User","1" becomes "User-1-Color".
        Me.SetValue(String.Concat(String.Join("-", GroupKeys), "-", Key), Value)
    End Sub

    Protected Function GetValue(Of T)(Key As String, DefaultValue As T) As T
        ' Uses StateExtensions.TryGetValue, so a missing key or a stored Nothing both yield
        ' DefaultValue.
        Return Me.vStore.TryGetValue(Key, DefaultValue)
    End Function

    Protected Function GetValue(Of T)(Key As String, DefaultValue As T, ParamArray GroupKeys As String()) As T
        Return Me.GetValue(String.Concat(String.Join("-", GroupKeys), "-", Key), DefaultValue)
    End Function

    Protected Function DeleteValue(Of T)(Key As String, DefaultValue As T) As T
        ' Gives back the value that was stored, or DefaultValue as GetValue does.
        Dim Value = Me.GetValue(Key, DefaultValue)
        Me.vStore.Remove(Key)
        Return Value
    End Function

    Protected Function DeleteValue(Of T)(Key As String, DefaultValue As T, ParamArray GroupKeys As String()) As T
        Return Me.DeleteValue(String.Concat(String.Join("-", GroupKeys), "-", Key), DefaultValue)
    End Function

    #End Region

    Public Overridable Sub Delete()
        DeleteBy(Nothing)
    End Sub

    Protected Sub Delete(ParamArray GroupKeys As String())
        ' The trailing "-" makes group "User","1" match "User-1-Color" but not "User-10-Color".
        DeleteBy(String.Concat(String.Join("-", GroupKeys), "-"))
    End Sub

    Private Sub DeleteBy(Filter As String)
        ' Delete() passes Nothing, which clears the whole store. For the automatic variant, that
        ' means every isolated storage setting.
        If String.IsNullOrEmpty(Filter) Then
            Me.vStore.Clear()
        Else

            ' Keys are copied to an array first, because removing entries while enumerating the
            ' live Keys collection would break the enumeration.
            Dim Keys(Me.vStore.Keys.Count - 1) As String
            Me.vStore.Keys.CopyTo(Keys, 0)

            For Each Key As String In Keys
                If Key.StartsWith(Filter) Then
                    Me.vStore.Remove(Key)
                End If
            Next
        End If
    End Sub

End Class


''' <summary>
''' Riferisce tutti le proprietà direttamente ad IsolatedStorageSettings
''' </summary>
Public MustInherit Class AutomaticApplicationSettings
    Inherits ApplicationSettings

    Protected Sub New()
        ' The store is the isolated storage settings dictionary itself, so each SetValue or
        ' DeleteValue changes it directly.
        MyBase.New(IsolatedStorageSettings.ApplicationSettings)
    End Sub

End Class


''' <summary>
''' Mantiene i valori in memoria fin quando non viene invocato esplicitamente il metodo Save
''' </summary>
Public MustInherit Class ManualApplicationSettings
    Inherits ApplicationSettings

    Protected Sub New()
        ' Starts from a snapshot of the persisted settings; later changes stay in this private
        ' dictionary.
        MyBase.New(New Dictionary(Of String, Object)())

        With IsolatedStorageSettings.ApplicationSettings
            For Each KeyVal In IsolatedStorageSettings.ApplicationSettings
                MyBase.Store.Add(KeyVal.Key, KeyVal.Value)
            Next
        End With
    End Sub

    Public Sub Save()
        With IsolatedStorageSettings.ApplicationSettings
            ' Clears before copying back, so keys removed in memory also disappear from the
            ' persisted settings.
            .Clear()

            For Each KeyVal In Me.Store
                .Add(KeyVal.Key, KeyVal.Value)
            Next
        End With
    End Sub

End Class
