Imports Dordania.TrueView.DataBridge
Imports Dordania.TrueView.DataBridge.Databases
Imports Dordania.TrueView.UI

''' <summary>
''' The DataBridge's jobs on the example assembly, through DataBridge.Instance as the program
''' joins it. One class, so that the tests take turns with the one instance.
''' </summary>
Public Class DataBridgeTests

    ''' <summary>
    ''' The example assembly yields ten entity classes and nine relationships. Address and IPayment
    ''' start Unmapped and Order starts TablePerSubClass. Later tests start from these numbers, such
    ''' as ten mapping files and eight relationships after pairing.
    ''' </summary>
    <Fact()> _
    Public Sub LoadingTheAssemblyFillsTheGrids()
        ' Each call to load points the one shared instance at the example assembly, sets the
        ' target database and gives it a new empty output directory.
        Dim bridge As DataBridge = load(New PostgreSQL)
        Assert.Equal(10, bridge.EntityClasses.Count)
        Assert.Equal(EntityClass.MappingStrategy.Unmapped, bridge.EntityClasses.GetItem(GetType(Shop.Address)).TableMappingStrategy)
        Assert.Equal(EntityClass.MappingStrategy.Unmapped, bridge.EntityClasses.GetItem(GetType(Shop.IPayment)).TableMappingStrategy)
        Assert.Equal(EntityClass.MappingStrategy.TablePerSubClass, bridge.EntityClasses.GetItem(GetType(Shop.Order)).TableMappingStrategy)
        ' Nine relationships while nothing is paired. PairingSharesOneLinkTable expects eight once
        ' two of them share one relationship, and nine again after they are unpaired.
        Assert.Equal(9, bridge.Relationships.Count)
    End Sub

    <Fact()> _
    Public Sub WriteMappingsWritesOneFilePerClass()
        Dim bridge As DataBridge = load(New PostgreSQL)
        bridge.WriteMappings()
        ' Ten files, one for each of the ten loaded classes, including the Unmapped Address. Its
        ' file is still written, since the read at 262 would fail otherwise, but it holds no class
        ' element.
        Assert.Equal(10, Directory.GetFiles(bridge.OutputDirectory, "*.hbm.xml").Length)
        ' Table and column names in the mappings are quoted with backticks, such as `Party` here
        ' and `Notes` at 326.
        Assert.Contains("<class name=""Shop.Party, Shop"" table=""`Party`""", mapping(bridge, "Party"))
        Dim customer As String = mapping(bridge, "Customer")
        Assert.Contains("<joined-subclass name=""Shop.Customer, Shop"" extends=""Shop.Party, Shop""", customer)
        Assert.Contains("<component name=""Address""", customer)
        Assert.Contains("<one-to-many class=""Shop.Order, Shop"" />", customer)
        Dim order As String = mapping(bridge, "Order")
        Assert.Contains("<many-to-one name=""Customer""", order)
        Assert.Contains("<idbag name=""Lines""", order)
        Assert.Contains("meta-type=""String"" id-type=""System.Int32""", order)
        Assert.Contains("<component name=""AccessDetails""", order)
        Assert.Contains("type=""Shop.OrderStatus, Shop""", order)
        Assert.DoesNotContain("<class", mapping(bridge, "Address"))

        ' A composition of a class that is not loaded leaves no element open.
        bridge.EntityClasses.Remove(bridge.EntityClasses.GetItem(GetType(Shop.Address)))
        ' The mappings are written a second time, into the same directory, after Address has left
        ' the loaded classes. Customer keeps its Address property, so its mapping is read again to
        ' check what that property now produces.
        bridge.WriteMappings()
        Assert.DoesNotContain("</many-to-one>", mapping(bridge, "Customer"))
    End Sub

    <Fact()> _
    Public Sub WriteSchemaWritesTheScript()
        Dim bridge As DataBridge = load(New PostgreSQL)
        bridge.WriteMappings()
        ' Every test that reads the script calls WriteMappings first and WriteSchema after it.
        bridge.WriteSchema()
        Dim script As String = File.ReadAllText(Path.Combine(bridge.OutputDirectory, "Shop_PostgreSQL.sql"))
        ' Eleven tables are expected. While the relationships are unpaired, Product.Categories and
        ' Category.Products each get their own link table, Product_Categories and
        ' Category_Products. Paired, they share Product_Category, as PairingSharesOneLinkTable
        ' shows.
        For Each table As String In New String() {"Party", "Customer", "Order", "Order_Lines", "OrderLine", "Product", "Product_Categories", "Category", "Category_Products", "CardPayment", "CashPayment"}
            Assert.Contains("create table """ & table & """ (", script)
        Next
        ' An Unmapped class such as Address gets no table of its own.
        Assert.DoesNotContain("create table ""Address""", script)

        ' A mapped interface is mapped once, with its implementing classes.
        bridge = load(New PostgreSQL)
        ' The mapped interface's strategy is changed on a fresh load, so this script is compared
        ' with the one above, where IPayment was Unmapped and had no table.
        bridge.EntityClasses.GetItem(GetType(Shop.IPayment)).TableMappingStrategy = EntityClass.MappingStrategy.TablePerSubClass
        bridge.WriteMappings()
        bridge.WriteSchema()
        Assert.Contains("create table ""IPayment"" (", File.ReadAllText(Path.Combine(bridge.OutputDirectory, "Shop_PostgreSQL.sql")))
    End Sub

    ''' <summary>
    ''' A class to be mapped without a key, and a reference to a class that is not loaded.
    ''' </summary>
    <Fact()> _
    Public Sub InvalidClassesWriteNoMapping()
        Dim bridge As DataBridge = load(New PostgreSQL)
        bridge.EntityClasses.GetItem(GetType(Shop.Address)).TableMappingStrategy = EntityClass.MappingStrategy.TablePerSubClass
        ' Giving Address a table strategy makes WriteMappings throw, because the class has no key.
        Dim fault As Exception = Assert.Throws(Of InvalidOperationException)(Sub() bridge.WriteMappings())
        Assert.Contains("Shop.Address has no primary key", fault.Message)

        ' This second load expects the defaults again. Address is Unmapped once more, so the fault
        ' that follows names Customer and not Address.
        bridge = load(New PostgreSQL)
        bridge.EntityClasses.Remove(bridge.EntityClasses.GetItem(GetType(Shop.Customer)))
        fault = Assert.Throws(Of InvalidOperationException)(Sub() bridge.WriteMappings())
        Assert.Contains("Shop.Order.Customer refers to Shop.Customer", fault.Message)
        ' After the failure the new output directory holds no file at all, so no mapping is left
        ' half written.
        Assert.Empty(Directory.GetFiles(bridge.OutputDirectory))
    End Sub

    <Fact()> _
    Public Sub TablePerClassHierarchyWritesOneTable()
        Dim bridge As DataBridge = load(New PostgreSQL)
        ' Both Party and Customer are switched to the hierarchy strategy. Party's mapping then
        ' carries the OBJECT_TYPE discriminator column, and Customer's carries its full type name
        ' as the discriminator value.
        bridge.EntityClasses.GetItem(GetType(Shop.Party)).TableMappingStrategy = EntityClass.MappingStrategy.TablePerClassHierarchy
        bridge.EntityClasses.GetItem(GetType(Shop.Customer)).TableMappingStrategy = EntityClass.MappingStrategy.TablePerClassHierarchy
        bridge.WriteMappings()
        Assert.Contains("<discriminator column=""`OBJECT_TYPE`""", mapping(bridge, "Party"))
        Assert.Contains("<subclass name=""Shop.Customer, Shop"" extends=""Shop.Party, Shop"" discriminator-value=""Shop.Customer""", mapping(bridge, "Customer"))
    End Sub

    ''' <summary>
    ''' Oracle takes short names and long strings as clobs, and has a Guid type; PostgreSQL's
    ''' dialect has none, so a Guid key is a string of 40.
    ''' </summary>
    <Fact()> _
    Public Sub DatabaseLimitsShapeTheMappings()
        Dim bridge As DataBridge = load(New Oracle)
        ' Oracle cuts a table name of 40 characters down to 30. The 18 characters of
        ' Product_Categories are under that limit, so that column name comes back unchanged.
        Assert.Equal(30, bridge.TargetDatabase.trimTableName(New String("x"c, 40)).Length)
        Assert.Equal("Product_Categories", bridge.TargetDatabase.trimColumnName("Product_Categories"))
        bridge.WriteMappings()
        ' The same Notes property is a StringClob under Oracle but a String of length 8000 under
        ' PostgreSQL, as 331 checks.
        Assert.Contains("name=""Notes"" access=""field.pascalcase-underscore"" column=""`Notes`"" type=""StringClob""", mapping(bridge, "Customer"))
        Assert.Contains("type=""System.Guid""", mapping(bridge, "Product"))

        bridge = load(New PostgreSQL)
        bridge.WriteMappings()
        Assert.Contains("column=""`Notes`"" type=""System.String"" length=""8000""", mapping(bridge, "Customer"))
        Assert.Contains("column=""`Product_OID`"" type=""System.String"" length=""40""", mapping(bridge, "Product"))
    End Sub

    <Fact()> _
    Public Sub PairingSharesOneLinkTable()
        Dim bridge As DataBridge = load(New PostgreSQL)
        Dim categories As ClassProperty = classProperty(bridge, GetType(Shop.Product), "Categories")
        Dim products As ClassProperty = classProperty(bridge, GetType(Shop.Category), "Products")
        ' Setting the target on one side is enough: both properties then hold the same
        ' relationship object, of type ManyToMany, and the count drops from nine to eight.
        categories.Relationship.Target = products
        Assert.Same(categories.Relationship, products.Relationship)
        Assert.Equal(PropertyRelationship.RelationshipType.ManyToMany, categories.Relationship.Type)
        Assert.Equal(8, bridge.Relationships.Count)
        bridge.WriteMappings()
        ' The owning Product side names the shared link table Product_Category without inverse.
        ' The Category side names the same table with inverse="true".
        Assert.Contains("<idbag name=""Categories"" access=""Dordania.TrueView.Persistence.NH.PropertyAccessor, Dordania.TrueView"" generic=""true"" table=""`Product_Category`"" cascade=""none"" lazy=""true"">", mapping(bridge, "Product"))
        Assert.Contains("table=""`Product_Category`"" cascade=""none"" inverse=""true""", mapping(bridge, "Category"))

        ' Clearing the target splits the pair again: each side holds its own relationship and the
        ' count is back to nine.
        categories.Relationship.Target = Nothing
        Assert.NotSame(categories.Relationship, products.Relationship)
        Assert.Equal(9, bridge.Relationships.Count)
    End Sub

    ''' <summary>
    ''' A target from an unrelated class is ignored; rows without a target are highlighted, but
    ''' for AccessDetails.
    ''' </summary>
    <Fact()> _
    Public Sub UnpairedRowsAreHighlighted()
        Dim bridge As DataBridge = load(New PostgreSQL)
        Dim categories As PropertyRelationship = classProperty(bridge, GetType(Shop.Product), "Categories").Relationship
        ' Order.Customer belongs to a class unrelated to Product, so the assignment is dropped and
        ' the target stays Nothing.
        categories.Target = classProperty(bridge, GetType(Shop.Order), "Customer")
        Assert.Null(categories.Target)
        Assert.Equal(Color.MistyRose, style(categories))
        ' AccessDetails has no target either, yet its row keeps the default color.
        Assert.Equal(Color.Empty, style(classProperty(bridge, GetType(Shop.Order), "AccessDetails").Relationship))
        categories.Target = classProperty(bridge, GetType(Shop.Category), "Products")
        Assert.Equal(Color.Empty, style(categories))
    End Sub

#Region " Helpers "

    ''' <summary>
    ''' The tests share DataBridge.Instance, and each call to load only overwrites its settings.
    ''' Every test therefore begins by calling load.
    ''' </summary>
    Private Shared Function load(ByVal database As AbstractDatabase) As DataBridge
        Dim bridge As DataBridge = DataBridge.Instance
        bridge.AssemblyFilePath = GetType(Shop.Order).Assembly.Location
        bridge.TargetDatabase = database
        ' A Guid-named temp directory keeps files from earlier calls out of the counts at 250 and
        ' 303.
        bridge.OutputDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Return bridge
    End Function

    Private Shared Function mapping(ByVal bridge As DataBridge, ByVal className As String) As String
        ' Mapping files are named after the full class name, such as Shop.Customer.hbm.xml. If the
        ' file is missing, File.ReadAllText throws and the test fails.
        Return File.ReadAllText(Path.Combine(bridge.OutputDirectory, "Shop." & className & ".hbm.xml"))
    End Function

    Private Shared Function classProperty(ByVal bridge As DataBridge, ByVal type As Type, ByVal name As String) As ClassProperty
        Return bridge.EntityClasses.GetItem(type).Properties.Find(Function(p) p.Name = name)
    End Function

    ''' <summary>
    ''' Only the row-level ApplyStyle is called, never the member overload. If the row sets no
    ''' color, BackColor keeps its default, which equals Color.Empty.
    ''' </summary>
    Private Shared Function style(ByVal row As IStylable) As Color
        Dim args As New StyleArgs
        row.ApplyStyle(args)
        Return args.BackColor
    End Function

    ''' <summary>
    ''' StyleArgs holds plain values with no grid cell behind it, so the styling of rows can be
    ''' checked without opening a window.
    ''' </summary>
    Private Class StyleArgs
        Implements IStyleArgs
        Public Property BackColor As Color Implements IStyleArgs.BackColor
        Public Property ToolTipText As String Implements IStyleArgs.ToolTipText
    End Class

#End Region

End Class
