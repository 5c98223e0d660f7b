Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.Globalization
Imports System.IO
Imports System.Reflection

Namespace cyrevan.script.common
    ''' <summary>
    ''' The resolvers exported by the assemblies in the application's folder, composed with MEF;
    ''' and the locales the application's string tables hold.
    ''' </summary>
    Public Class ResolverFactory
        ''' <summary>The locale of the neutral string tables.</summary>
        Private Const NeutralLocale As String = "en-US"

        ''' <summary>
        ''' The one composition that designer, run time and user interface share: every instance would
        ''' compose the same exports of the same folder.
        ''' </summary>
        Private Shared s_instance As ResolverFactory
        Private Shared s_uiLocale As String

        Private ReadOnly m_resolvers As IList(Of IElementResolver)
        Private ReadOnly m_localeId As String

        Private Sub New(localeId As String)
            m_localeId = localeId
            Dim catalog As New AggregateCatalog()
            For Each asm As Assembly In ApplicationAssemblies()
                catalog.Catalogs.Add(New AssemblyCatalog(asm))
            Next
            Using container As New CompositionContainer(catalog)
                m_resolvers = container.GetExportedValues(Of IElementResolver)().ToList()
            End Using
        End Sub

        ''' <summary>
        ''' The assemblies in the application's folder whose types load; one already loaded is
        ''' taken as it is, so that its types stay the ones its callers know.
        ''' </summary>
        Private Shared Function ApplicationAssemblies() As IEnumerable(Of Assembly)
            Dim found As New List(Of Assembly)
            Dim loaded As Assembly() = AppDomain.CurrentDomain.GetAssemblies()
            For Each file As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
                Try
                    Dim name As AssemblyName = AssemblyName.GetAssemblyName(file)
                    Dim asm As Assembly = loaded.FirstOrDefault(Function(a) AssemblyName.ReferenceMatchesDefinition(a.GetName(), name))
                    If asm Is Nothing Then
                        asm = Assembly.LoadFrom(file)
                    End If
                    asm.GetTypes()
                    found.Add(asm)
                Catch ex As Exception When TypeOf ex Is BadImageFormatException OrElse TypeOf ex Is ReflectionTypeLoadException OrElse TypeOf ex Is FileLoadException
                    ' Not a .NET assembly, or one whose dependencies are missing here: it exports nothing.
                End Try
            Next
            Return found
        End Function

        Public ReadOnly Property LocaleId As String
            Get
                Return m_localeId
            End Get
        End Property

        ''' <summary>
        ''' The locale ids of the application's string tables: the neutral one first, then one for
        ''' each culture folder that holds satellite resources.
        ''' </summary>
        Public Shared Function AvailableLocales() As String()
            Dim locales As New List(Of String) From {NeutralLocale}
            For Each folder As String In Directory.GetDirectories(AppDomain.CurrentDomain.BaseDirectory)
                Dim name As String = Path.GetFileName(folder)
                If Directory.GetFiles(folder, "*.resources.dll").Length > 0 AndAlso
                   CultureInfo.GetCultures(CultureTypes.AllCultures).Any(Function(c) c.Name.Equals(name, StringComparison.OrdinalIgnoreCase)) AndAlso
                   Not locales.Contains(name, StringComparer.OrdinalIgnoreCase) Then
                    locales.Add(name)
                End If
            Next
            Return locales.ToArray()
        End Function

        ''' <summary>
        ''' Chooses the UI locale: the user's UI culture if a string table holds it (or its
        ''' language), else the first available locale.
        ''' </summary>
        Public Shared Sub InitlizeUILocale()
            Dim locales As String() = AvailableLocales()
            Dim culture As CultureInfo = CultureInfo.CurrentUICulture
            s_uiLocale = If(locales.FirstOrDefault(Function(l) l.Equals(culture.Name, StringComparison.OrdinalIgnoreCase)),
                         If(locales.FirstOrDefault(Function(l) l.Split("-"c)(0).Equals(culture.TwoLetterISOLanguageName, StringComparison.OrdinalIgnoreCase)),
                            locales(0)))
        End Sub

        Public Shared Sub InitializeDesignTimeInstance()
            Compose()
        End Sub

        Public Shared Sub InitializeRunTimeInstance()
            Compose()
        End Sub

        Public Shared Sub InitializeUIInstance()
            Compose()
        End Sub

        Private Shared Sub Compose()
            If s_instance Is Nothing Then
                s_instance = New ResolverFactory(UILocale)
            End If
        End Sub

        Private Shared ReadOnly Property UILocale As String
            Get
                If s_uiLocale Is Nothing Then
                    InitlizeUILocale()
                End If
                Return s_uiLocale
            End Get
        End Property

        ''' <summary>The instance scripts are resolved with.</summary>
        Public Shared ReadOnly Property RunTimeInstance As ResolverFactory
            Get
                Compose()
                Return s_instance
            End Get
        End Property

        ''' <summary>The instance the user interface reads names and its locale from.</summary>
        Public Shared ReadOnly Property UIInstance As ResolverFactory
            Get
                Compose()
                Return s_instance
            End Get
        End Property

        ''' <summary>
        ''' The resolvers named name (ignoring case) that take subjectTypeId as subject, in the
        ''' order they were composed.
        ''' </summary>
        Public Function FindResolvers(name As String, subjectTypeId As String) As IEnumerable(Of IElementResolver)
            Return m_resolvers.Where(Function(r) String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase) AndAlso
                                         r.SubjectTypeIds.Split(","c).Any(Function(t) t.Trim() = subjectTypeId))
        End Function
    End Class
End Namespace
