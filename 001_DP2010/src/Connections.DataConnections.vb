Imports DP2010.Workspace
Imports System.Data.OleDb
Imports System.Xml.Serialization
Imports DP2010.DataServer

Partial Public Class Connections
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Two-way bridge between the tree and a flat list. The getter walks the category nodes and
    ''' builds the list from their Tags. The setter adds nodes for each list entry under the
    ''' category nodes. Every connection or query node must carry a DataConnection in its Tag,
    ''' because the getter reads Tags without checking them.
    ''' </summary>
    Public Property DataConnections() As List(Of DataConnection)
        Get

            ' Entries are added one category at a time, in the fixed order of the loops below, and
            ' in tree order within each category. Each connection is followed at once by its own
            ' queries. The setter relies on that order to find a query's parent.
            Dim dcReturn As New List(Of DataConnection)
            'shema: connection data connection query
            For Each tnConnection As TreeNode In tnMicrosoftAccess.Nodes
                ' Only Name and, for queries, ConnectionID are taken from the tree. Every other
                ' field comes from the Tag as the setter stored it.
                Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                ' The node text decides the saved name, so whatever label the tree shows is what
                ' gets written back.
                dcConnection.Name = tnConnection.Text
                ' Adding the connection before its children are walked is what puts it ahead of
                ' its queries in the list. A setter given this list then finds the parent node
                ' already in the tree when each query entry arrives.
                dcReturn.Add(dcConnection)
                ' Example: a connection node "Sales" with query children "Q1" and "Q2" yields
                ' three entries in that order: Sales, then Q1 and Q2, both with ConnectionID set
                ' to Sales's ID.
                For Each tnQuery As TreeNode In tnConnection.Nodes
                    ' The inner loop reads only one level below the connection node. A node nested
                    ' under a query node is therefore not part of the result.
                    Dim dcQuery As DataConnection = CType(tnQuery.Tag, DataConnection)
                    ' ConnectionID is rewritten from the node the query sits under, whatever value
                    ' it carried before. The saved link therefore always follows the tree
                    ' position.
                    dcQuery.ConnectionID = dcConnection.ID
                    ' Renaming a query node in the tree changes only this field. The Tag keeps
                    ' every other value the setter stored for the query.
                    dcQuery.Name = tnQuery.Text
                    dcReturn.Add(dcQuery)
                Next
            Next

            ' SQL Server entries come after every Access entry. Example: Access connection A with
            ' query a1 and SQL Server connection S give the list A, a1, S, whatever order the
            ' setter first received them in.
            For Each tnConnection As TreeNode In tnMicrosoftSQLServer.Nodes
                Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                dcConnection.Name = tnConnection.Text
                dcReturn.Add(dcConnection)
                For Each tnQuery As TreeNode In tnConnection.Nodes
                    Dim dcQuery As DataConnection = CType(tnQuery.Tag, DataConnection)
                    ' Example: a SQL Server query stored with ConnectionID 7, found under a
                    ' connection node whose Tag has ID 12, is returned with ConnectionID 12.
                    dcQuery.ConnectionID = dcConnection.ID
                    dcQuery.Name = tnQuery.Text
                    dcReturn.Add(dcQuery)
                Next
            Next

            ' A category's position in the list is fixed by the order of these loops. A list that
            ' held an Oracle connection before a MySQL one comes back from a set-then-get round
            ' trip with MySQL first, because this loop runs before the Oracle loop.
            For Each tnConnection As TreeNode In tnMySQL.Nodes
                Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                dcConnection.Name = tnConnection.Text
                dcReturn.Add(dcConnection)
                For Each tnQuery As TreeNode In tnConnection.Nodes
                    Dim dcQuery As DataConnection = CType(tnQuery.Tag, DataConnection)
                    dcQuery.ConnectionID = dcConnection.ID
                    dcQuery.Name = tnQuery.Text
                    dcReturn.Add(dcQuery)
                Next
            Next

            ' ODBC is read before OLEDB and Oracle, although the setter's cases list Oracle before
            ' ODBC. The order of cases in the setter has no effect on the order of this list.
            For Each tnConnection As TreeNode In tnODBC.Nodes
                Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                dcConnection.Name = tnConnection.Text
                dcReturn.Add(dcConnection)
                For Each tnQuery As TreeNode In tnConnection.Nodes
                    Dim dcQuery As DataConnection = CType(tnQuery.Tag, DataConnection)
                    dcQuery.ConnectionID = dcConnection.ID
                    dcQuery.Name = tnQuery.Text
                    dcReturn.Add(dcQuery)
                Next
            Next

            ' A connection node with no query children adds just one entry. Example: OLEDB
            ' connections X (no queries) and Y (one query) add three entries: X, Y, then Y's
            ' query.
            For Each tnConnection As TreeNode In tnOLEDB.Nodes
                Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                dcConnection.Name = tnConnection.Text
                dcReturn.Add(dcConnection)
                For Each tnQuery As TreeNode In tnConnection.Nodes
                    Dim dcQuery As DataConnection = CType(tnQuery.Tag, DataConnection)
                    dcQuery.ConnectionID = dcConnection.ID
                    dcQuery.Name = tnQuery.Text
                    dcReturn.Add(dcQuery)
                Next
            Next

            ' Example: an Oracle category with two connections, the first holding two queries and
            ' the second none, adds four entries: the first connection, its two queries, then the
            ' second connection.
            For Each tnConnection As TreeNode In tnOracle.Nodes
                Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                dcConnection.Name = tnConnection.Text
                dcReturn.Add(dcConnection)
                For Each tnQuery As TreeNode In tnConnection.Nodes
                    Dim dcQuery As DataConnection = CType(tnQuery.Tag, DataConnection)
                    dcQuery.ConnectionID = dcConnection.ID
                    dcQuery.Name = tnQuery.Text
                    dcReturn.Add(dcQuery)
                Next
            Next

            ' Excel entries fall between the Oracle entries and the text file entries in the
            ' returned list, as the fixed loop order sets them.
            For Each tnConnection As TreeNode In tnExcel.Nodes
                Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                dcConnection.Name = tnConnection.Text
                dcReturn.Add(dcConnection)
                For Each tnQuery As TreeNode In tnConnection.Nodes
                    Dim dcQuery As DataConnection = CType(tnQuery.Tag, DataConnection)
                    dcQuery.ConnectionID = dcConnection.ID
                    dcQuery.Name = tnQuery.Text
                    dcReturn.Add(dcQuery)
                Next
            Next

            ' Text file connections are written together with the queries under each connection.
            For Each tnConnection As TreeNode In tnTextfile.Nodes
                Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                dcConnection.Name = tnConnection.Text
                dcReturn.Add(dcConnection)
                For Each tnQuery As TreeNode In tnConnection.Nodes
                    Dim dcQuery As DataConnection = CType(tnQuery.Tag, DataConnection)
                    ' The ID written here comes from the Tag of the text file connection, not from
                    ' its node text. Renaming the connection node does not change which ID its
                    ' queries receive.
                    dcQuery.ConnectionID = dcConnection.ID
                    dcQuery.Name = tnQuery.Text
                    dcReturn.Add(dcQuery)
                Next
            Next

            ' XML is the last category read before the first Nothing check. Every category node
            ' read up to this point is used directly, so each must exist when the getter runs.
            For Each tnConnection As TreeNode In tnXML.Nodes
                Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                dcConnection.Name = tnConnection.Text
                dcReturn.Add(dcConnection)
                For Each tnQuery As TreeNode In tnConnection.Nodes
                    Dim dcQuery As DataConnection = CType(tnQuery.Tag, DataConnection)
                    dcQuery.ConnectionID = dcConnection.ID
                    dcQuery.Name = tnQuery.Text
                    dcReturn.Add(dcQuery)
                Next
            Next

            ' This category node may be Nothing, and the check skips the whole category then. In
            ' that case the setter also drops RSS feed entries, so the category is neither shown
            ' nor saved.
            If tnRSSFeed IsNot Nothing Then
                ' Once the check passes, the RSS category is walked like the database categories,
                ' two levels deep, with each query linked to the RSS connection above it.
                For Each tnConnection As TreeNode In tnRSSFeed.Nodes
                    Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                    dcConnection.Name = tnConnection.Text
                    dcReturn.Add(dcConnection)
                    For Each tnQuery As TreeNode In tnConnection.Nodes
                        Dim dcQuery As DataConnection = CType(tnQuery.Tag, DataConnection)
                        dcQuery.ConnectionID = dcConnection.ID
                        dcQuery.Name = tnQuery.Text
                        dcReturn.Add(dcQuery)
                    Next
                Next
            End If

            ' Twitter connections are saved together with the queries under each connection.
            For Each tnConnection As TreeNode In tnTwitter.Nodes
                Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                dcConnection.Name = tnConnection.Text
                dcReturn.Add(dcConnection)
                For Each tnQuery As TreeNode In tnConnection.Nodes
                    Dim dcQuery As DataConnection = CType(tnQuery.Tag, DataConnection)
                    ' A Twitter query takes its link from the Twitter connection node it sits
                    ' under, never from a node in another category, because the inner loop only
                    ' walks this connection's children.
                    dcQuery.ConnectionID = dcConnection.ID
                    dcQuery.Name = tnQuery.Text
                    dcReturn.Add(dcQuery)
                Next
            Next

            ' JSON file entries follow the Twitter entries, each connection still followed by its
            ' own queries.
            For Each tnConnection As TreeNode In tnJSON.Nodes
                Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                dcConnection.Name = tnConnection.Text
                dcReturn.Add(dcConnection)
                For Each tnQuery As TreeNode In tnConnection.Nodes
                    Dim dcQuery As DataConnection = CType(tnQuery.Tag, DataConnection)
                    dcQuery.ConnectionID = dcConnection.ID
                    dcQuery.Name = tnQuery.Text
                    dcReturn.Add(dcQuery)
                Next
            Next

            ' oData is the last two-level category before the flat ones. Here the children of each
            ' connection are read as queries, while in the flat categories below nothing under a
            ' child node is read.
            For Each tnConnection As TreeNode In tnoData.Nodes
                Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                dcConnection.Name = tnConnection.Text
                dcReturn.Add(dcConnection)
                For Each tnQuery As TreeNode In tnConnection.Nodes
                    Dim dcQuery As DataConnection = CType(tnQuery.Tag, DataConnection)
                    dcQuery.ConnectionID = dcConnection.ID
                    dcQuery.Name = tnQuery.Text
                    dcReturn.Add(dcQuery)
                Next
            Next

            ' The category nodes from here on may be Nothing and are checked first. Their entries
            ' are read flat: each child node is one entry, and nothing below it is read.
            If tnDynamicLikes IsNot Nothing Then
                ' An entry read here keeps the Level it had when the setter saw it. A query-level
                ' DynamicLikes entry therefore comes back as a query with its ConnectionID left as
                ' stored, since no parent connection exists to rewrite it.
                For Each tnConnection As TreeNode In tnDynamicLikes.Nodes
                    Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                    dcConnection.Name = tnConnection.Text
                    dcReturn.Add(dcConnection)
                Next
            End If

            If tnDynamicNews IsNot Nothing Then
                ' Example: three nodes under the DynamicNews category add three entries in tree
                ' order, and nothing nested below those nodes is added.
                For Each tnConnection As TreeNode In tnDynamicNews.Nodes
                    Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                    dcConnection.Name = tnConnection.Text
                    dcReturn.Add(dcConnection)
                Next
            End If

            If tnDataPointWeather IsNot Nothing Then
                ' Entries from this category follow the DynamicNews entries and precede the
                ' DynamicWeather entries in the list.
                For Each tnConnection As TreeNode In tnDataPointWeather.Nodes
                    Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                    dcConnection.Name = tnConnection.Text
                    dcReturn.Add(dcConnection)
                Next
            End If
            If tnDynamicWeather IsNot Nothing Then
                ' With this check, a form built without a DynamicWeather category node returns no
                ' DynamicWeather entries instead of failing on the missing node.
                For Each tnConnection As TreeNode In tnDynamicWeather.Nodes
                    Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                    dcConnection.Name = tnConnection.Text
                    dcReturn.Add(dcConnection)
                Next
            End If
            If tnDynamicWeatherForecastIO IsNot Nothing Then
                ' ForecastIO entries are read flat, one entry per child node, with only Name
                ' replaced by the node text.
                For Each tnConnection As TreeNode In tnDynamicWeatherForecastIO.Nodes
                    Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                    dcConnection.Name = tnConnection.Text
                    dcReturn.Add(dcConnection)
                Next
            End If
            If tnGoogleCalendar IsNot Nothing Then
                ' Google Calendar entries are read flat in the same way. Their order in the list
                ' is their order in the tree after sorting.
                For Each tnConnection As TreeNode In tnGoogleCalendar.Nodes
                    Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                    dcConnection.Name = tnConnection.Text
                    dcReturn.Add(dcConnection)
                Next
            End If

            If tnGoogleSheets IsNot Nothing Then
                ' Google Sheets is the last flat category before the two-level categories resume.
                For Each tnConnection As TreeNode In tnGoogleSheets.Nodes
                    Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                    dcConnection.Name = tnConnection.Text
                    dcReturn.Add(dcConnection)
                Next
            End If

            ' From here on, child nodes are again queries. Each is linked to the connection above
            ' it, as in the database categories.
            For Each tnConnection As TreeNode In tnMicrosoftSharePoint.Nodes
                ' SharePoint goes back to the two-level walk. Because it is read after all the
                ' flat categories, its entries follow the Google Sheets entries in the list.
                Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                dcConnection.Name = tnConnection.Text
                dcReturn.Add(dcConnection)
                For Each tnQuery As TreeNode In tnConnection.Nodes
                    Dim dcQuery As DataConnection = CType(tnQuery.Tag, DataConnection)
                    dcQuery.ConnectionID = dcConnection.ID
                    dcQuery.Name = tnQuery.Text
                    dcReturn.Add(dcQuery)
                Next
            Next

            For Each tnConnection As TreeNode In tnMicrosoftExchange.Nodes
                ' Exchange connections and their queries follow the SharePoint entries. Each
                ' query's ConnectionID is again set from the Exchange connection above it.
                Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                dcConnection.Name = tnConnection.Text
                dcReturn.Add(dcConnection)
                For Each tnQuery As TreeNode In tnConnection.Nodes
                    Dim dcQuery As DataConnection = CType(tnQuery.Tag, DataConnection)
                    dcQuery.ConnectionID = dcConnection.ID
                    dcQuery.Name = tnQuery.Text
                    dcReturn.Add(dcQuery)
                Next
            Next

            For Each tnConnection As TreeNode In tnMicrosoftYammer.Nodes
                ' Yammer is walked like the other two-level categories, so a Yammer query moved
                ' under another Yammer connection node is saved with that node's ID.
                Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                dcConnection.Name = tnConnection.Text
                dcReturn.Add(dcConnection)
                For Each tnQuery As TreeNode In tnConnection.Nodes
                    Dim dcQuery As DataConnection = CType(tnQuery.Tag, DataConnection)
                    dcQuery.ConnectionID = dcConnection.ID
                    dcQuery.Name = tnQuery.Text
                    dcReturn.Add(dcQuery)
                Next
            Next

            For Each tnConnection As TreeNode In tnMicrosoftOutlook.Nodes
                ' The setter puts query-level Outlook entries straight under this category node,
                ' beside the connection nodes. This loop reads them as connections: Name comes
                ' from the node, Level stays as stored, ConnectionID is not rewritten, and the
                ' inner loop finds no children under them.
                Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                dcConnection.Name = tnConnection.Text
                dcReturn.Add(dcConnection)
                For Each tnQuery As TreeNode In tnConnection.Nodes
                    Dim dcQuery As DataConnection = CType(tnQuery.Tag, DataConnection)
                    ' The setter never places an Outlook node under a connection node, so this
                    ' rewrite reaches only Outlook nodes nested there by other means.
                    dcQuery.ConnectionID = dcConnection.ID
                    dcQuery.Name = tnQuery.Text
                    dcReturn.Add(dcQuery)
                Next
            Next

            If tnDynamicNews2 IsNot Nothing Then
                ' DynamicNewsV2 entries are read flat, after the Outlook entries and before the
                ' OPC entries.
                For Each tnConnection As TreeNode In tnDynamicNews2.Nodes
                    Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                    dcConnection.Name = tnConnection.Text
                    dcReturn.Add(dcConnection)
                Next
            End If

            ' OPC is null-checked here, and like the RSS category it also writes
            ' the queries under each connection.
            If tnOPC IsNot Nothing Then
                ' OPC is the last category read, so its connections and queries end the list.
                For Each tnConnection As TreeNode In tnOPC.Nodes
                    Dim dcConnection As DataConnection = CType(tnConnection.Tag, DataConnection)
                    dcConnection.Name = tnConnection.Text
                    dcReturn.Add(dcConnection)
                    For Each tnQuery As TreeNode In tnConnection.Nodes
                        Dim dcQuery As DataConnection = CType(tnQuery.Tag, DataConnection)
                        dcQuery.ConnectionID = dcConnection.ID
                        dcQuery.Name = tnQuery.Text
                        dcReturn.Add(dcQuery)
                    Next
                Next
            End If

            ' A category with no nodes adds nothing, so an empty tree gives an empty list, never
            ' Nothing.
            Return dcReturn
        End Get
        Set(ByVal Connections As List(Of DataConnection))

            ' A Nothing list throws at this For Each. An empty list adds no nodes, but the sorting
            ' and expanding below still run. Nodes are only appended, so anything already under
            ' the category nodes stays.
            For Each dcConnection As DataConnection In Connections

                ' Entries whose Level is neither Connection nor Query fall through both cases and
                ' are not shown.
                Select Case dcConnection.Level

                    ' A connection entry becomes a child node of its category. Its query nodes are
                    ' added later, when the query entries that point at its ID arrive.
                    Case enumConnectionLevel.Connection
                        ' A connection-level entry whose Type has no case here is ignored. This
                        ' covers the Dynamic, Google and DynamicNewsV2 types, which only appear as
                        ' query-level entries below.
                        Select Case dcConnection.Type

                            Case enumConnectionTypes.MicrosoftAccess
                                ' A new node is made for each entry, with no search for an
                                ' existing node with the same ID. Setting the same list twice
                                ' therefore shows each connection twice.
                                Dim treeConnection As New TreeNode
                                treeConnection.Text = dcConnection.Name
                                ' The entry goes into the Tag, which is what the getter later
                                ' reads back. That is how the fields not shown in the tree survive
                                ' the round trip.
                                treeConnection.Tag = dcConnection
                                tnMicrosoftAccess.Nodes.Add(treeConnection)

                            ' SQL Server connections become children of their own category node,
                            ' so queries of type SQL Server can find them by ID further down.
                            Case enumConnectionTypes.MicrosoftSQLServer
                                Dim treeConnection As New TreeNode
                                treeConnection.Text = dcConnection.Name
                                treeConnection.Tag = dcConnection
                                tnMicrosoftSQLServer.Nodes.Add(treeConnection)

                            ' Example: a MySQL connection entry named "Orders" becomes a child
                            ' node labelled "Orders" under the MySQL category, with the entry
                            ' itself in the Tag.
                            Case enumConnectionTypes.MySQL
                                Dim treeConnection As New TreeNode
                                treeConnection.Text = dcConnection.Name
                                treeConnection.Tag = dcConnection
                                tnMySQL.Nodes.Add(treeConnection)

                            ' The order of cases in this Select has no effect. The category a node
                            ' lands in depends only on the entry's Type.
                            Case enumConnectionTypes.Oracle
                                Dim treeConnection As New TreeNode
                                treeConnection.Text = dcConnection.Name
                                treeConnection.Tag = dcConnection
                                tnOracle.Nodes.Add(treeConnection)

                            ' ODBC connections are placed the same way, and their queries look
                            ' them up by ID in this category alone.
                            Case enumConnectionTypes.ODBC
                                Dim treeConnection As New TreeNode
                                treeConnection.Text = dcConnection.Name
                                treeConnection.Tag = dcConnection
                                tnODBC.Nodes.Add(treeConnection)

                            ' OLEDB connection nodes carry the entry in the Tag, so the getter can
                            ' read the connection's ID and other fields back from them.
                            Case enumConnectionTypes.OLEDB
                                Dim treeConnection As New TreeNode
                                treeConnection.Text = dcConnection.Name
                                treeConnection.Tag = dcConnection
                                tnOLEDB.Nodes.Add(treeConnection)

                            ' An Excel connection entry's label is its Name when the node is
                            ' created; later edits to the label are what the getter saves.
                            Case enumConnectionTypes.Excel
                                Dim treeConnection As New TreeNode
                                treeConnection.Text = dcConnection.Name
                                treeConnection.Tag = dcConnection
                                tnExcel.Nodes.Add(treeConnection)

                            ' Text file connections get their own node here, which the text file
                            ' query case below searches by ID.
                            Case enumConnectionTypes.TextFile
                                Dim treeConnection As New TreeNode
                                treeConnection.Text = dcConnection.Name
                                treeConnection.Tag = dcConnection
                                tnTextfile.Nodes.Add(treeConnection)

                            ' XML connection nodes are appended after any nodes already under the
                            ' XML category.
                            Case enumConnectionTypes.XMLFile
                                Dim treeConnection As New TreeNode
                                treeConnection.Text = dcConnection.Name
                                treeConnection.Tag = dcConnection
                                tnXML.Nodes.Add(treeConnection)

                            Case enumConnectionTypes.RSSFeed
                                Dim treeConnection As New TreeNode
                                treeConnection.Text = dcConnection.Name
                                treeConnection.Tag = dcConnection
                                ' Without the RSS category node the new node is built and then
                                ' discarded, so the entry is lost from the tree.
                                If tnRSSFeed IsNot Nothing Then
                                    tnRSSFeed.Nodes.Add(treeConnection)
                                End If

                            ' A Twitter connection node starts with no children. Twitter queries
                            ' that appear later in the list are attached under it.
                            Case enumConnectionTypes.Twitter
                                Dim treeConnection As New TreeNode
                                treeConnection.Text = dcConnection.Name
                                treeConnection.Tag = dcConnection
                                tnTwitter.Nodes.Add(treeConnection)

                            ' JSON connection nodes are built the same way and become the targets
                            ' of the JSON query lookup.
                            Case enumConnectionTypes.JSONFile
                                Dim treeConnection As New TreeNode
                                treeConnection.Text = dcConnection.Name
                                treeConnection.Tag = dcConnection
                                tnJSON.Nodes.Add(treeConnection)

                            ' An oData connection entry becomes a node under the oData category,
                            ' with its queries attached by ID further down.
                            Case enumConnectionTypes.oData
                                Dim treeConnection As New TreeNode
                                treeConnection.Text = dcConnection.Name
                                treeConnection.Tag = dcConnection
                                tnoData.Nodes.Add(treeConnection)

                            ' SharePoint connection entries become parent nodes for SharePoint
                            ' queries.
                            Case enumConnectionTypes.MicrosoftSharePoint
                                Dim treeConnection As New TreeNode
                                treeConnection.Text = dcConnection.Name
                                treeConnection.Tag = dcConnection
                                tnMicrosoftSharePoint.Nodes.Add(treeConnection)

                            ' Exchange connections go under their category node, and the Exchange
                            ' query case below searches them by ID.
                            Case enumConnectionTypes.MicrosoftExchange
                                Dim treeConnection As New TreeNode
                                treeConnection.Text = dcConnection.Name
                                treeConnection.Tag = dcConnection
                                tnMicrosoftExchange.Nodes.Add(treeConnection)

                            ' Yammer connection nodes are the targets of the Yammer query lookup
                            ' further down.
                            Case enumConnectionTypes.MicrosoftYammer
                                Dim treeConnection As New TreeNode
                                treeConnection.Text = dcConnection.Name
                                treeConnection.Tag = dcConnection
                                tnMicrosoftYammer.Nodes.Add(treeConnection)

                            ' An Outlook connection node goes into the same collection where
                            ' query-level Outlook entries are later placed directly.
                            Case enumConnectionTypes.MicrosoftOutlook
                                Dim treeConnection As New TreeNode
                                treeConnection.Text = dcConnection.Name
                                treeConnection.Tag = dcConnection
                                tnMicrosoftOutlook.Nodes.Add(treeConnection)

                            ' OPC connections get a node here, which the OPC query case below
                            ' searches by ID.
                            Case enumConnectionTypes.OPC
                                Dim treeConnection As New TreeNode
                                treeConnection.Text = dcConnection.Name
                                treeConnection.Tag = dcConnection
                                tnOPC.Nodes.Add(treeConnection)

                        End Select

                    ' A query can only attach to a connection node that already exists. Its
                    ' connection entry must therefore come earlier in the list, as the getter's
                    ' output guarantees.
                    Case enumConnectionLevel.Query
                        ' Query entries also choose their category by Type. A Type with no case
                        ' below adds no node.
                        Select Case dcConnection.Type

                            Case enumConnectionTypes.MicrosoftAccess
                                ' Only this category's own connection nodes are searched. A query
                                ' is never attached across types, even when the IDs match.
                                For Each treeConnection As TreeNode In tnMicrosoftAccess.Nodes
                                    Dim dc As DataConnection
                                    ' Nodes without a Tag are passed over rather than read, so
                                    ' they cannot match any query.
                                    If treeConnection.Tag IsNot Nothing Then
                                        ' Example: for a query with ConnectionID 5, where the
                                        ' Access connection nodes carry IDs 3, 5 and 8, the loop
                                        ' skips the first node, attaches the query to the second,
                                        ' and never reaches the third.
                                        dc = CType(treeConnection.Tag, DataConnection)
                                        ' The first connection node with a matching ID takes the
                                        ' query, and Exit For stops the search. With duplicate
                                        ' IDs, later nodes never receive queries. If nothing
                                        ' matches, the query is dropped without an error.
                                        If dcConnection.ConnectionID = dc.ID Then
                                            ' The query node's label starts as the entry's Name.
                                            ' The getter later replaces Name with whatever the
                                            ' label shows at that time.
                                            Dim q As New TreeNode
                                            q.Text = dcConnection.Name
                                            q.Tag = dcConnection
                                            ' Adding the node under the matched connection puts it
                                            ' where the getter's inner loop looks. The getter then
                                            ' writes this connection's ID back as the query's
                                            ' ConnectionID.
                                            treeConnection.Nodes.Add(q)
                                            Exit For
                                        End If
                                    End If
                                Next

                            ' SQL Server queries search only the SQL Server connection nodes. A
                            ' query whose connection entry came later in the list finds no match
                            ' and is not shown.
                            Case enumConnectionTypes.MicrosoftSQLServer
                                For Each treeConnection As TreeNode In tnMicrosoftSQLServer.Nodes
                                    Dim dc As DataConnection
                                    If treeConnection.Tag IsNot Nothing Then
                                        dc = CType(treeConnection.Tag, DataConnection)
                                        If dcConnection.ConnectionID = dc.ID Then
                                            Dim q As New TreeNode
                                            q.Text = dcConnection.Name
                                            q.Tag = dcConnection
                                            treeConnection.Nodes.Add(q)
                                            Exit For
                                        End If
                                    End If
                                Next

                            ' MySQL queries are matched by comparing the query's ConnectionID with
                            ' each MySQL connection node's ID, in tree order.
                            Case enumConnectionTypes.MySQL
                                For Each treeConnection As TreeNode In tnMySQL.Nodes
                                    Dim dc As DataConnection
                                    If treeConnection.Tag IsNot Nothing Then
                                        dc = CType(treeConnection.Tag, DataConnection)
                                        If dcConnection.ConnectionID = dc.ID Then
                                            Dim q As New TreeNode
                                            q.Text = dcConnection.Name
                                            q.Tag = dcConnection
                                            treeConnection.Nodes.Add(q)
                                            Exit For
                                        End If
                                    End If
                                Next

                            ' Oracle queries follow the same lookup. With no Oracle connection
                            ' nodes at all, the loop body never runs and the query adds nothing.
                            Case enumConnectionTypes.Oracle
                                For Each treeConnection As TreeNode In tnOracle.Nodes
                                    Dim dc As DataConnection
                                    If treeConnection.Tag IsNot Nothing Then
                                        dc = CType(treeConnection.Tag, DataConnection)
                                        If dcConnection.ConnectionID = dc.ID Then
                                            Dim q As New TreeNode
                                            q.Text = dcConnection.Name
                                            q.Tag = dcConnection
                                            treeConnection.Nodes.Add(q)
                                            Exit For
                                        End If
                                    End If
                                Next

                            ' ODBC queries attach under the first ODBC connection node whose ID
                            ' equals their ConnectionID.
                            Case enumConnectionTypes.ODBC
                                For Each treeConnection As TreeNode In tnODBC.Nodes
                                    Dim dc As DataConnection
                                    If treeConnection.Tag IsNot Nothing Then
                                        dc = CType(treeConnection.Tag, DataConnection)
                                        If dcConnection.ConnectionID = dc.ID Then
                                            Dim q As New TreeNode
                                            q.Text = dcConnection.Name
                                            q.Tag = dcConnection
                                            treeConnection.Nodes.Add(q)
                                            Exit For
                                        End If
                                    End If
                                Next

                            ' OLEDB queries use the same search, and the first match ends it.
                            Case enumConnectionTypes.OLEDB
                                For Each treeConnection As TreeNode In tnOLEDB.Nodes
                                    Dim dc As DataConnection
                                    If treeConnection.Tag IsNot Nothing Then
                                        dc = CType(treeConnection.Tag, DataConnection)
                                        If dcConnection.ConnectionID = dc.ID Then
                                            Dim q As New TreeNode
                                            q.Text = dcConnection.Name
                                            q.Tag = dcConnection
                                            treeConnection.Nodes.Add(q)
                                            Exit For
                                        End If
                                    End If
                                Next

                            ' Excel queries are attached under the Excel connection node with the
                            ' matching ID. An unmatched Excel query leaves no trace in the tree.
                            Case enumConnectionTypes.Excel
                                For Each treeConnection As TreeNode In tnExcel.Nodes
                                    Dim dc As DataConnection
                                    If treeConnection.Tag IsNot Nothing Then
                                        dc = CType(treeConnection.Tag, DataConnection)
                                        If dcConnection.ConnectionID = dc.ID Then
                                            Dim q As New TreeNode
                                            q.Text = dcConnection.Name
                                            q.Tag = dcConnection
                                            treeConnection.Nodes.Add(q)
                                            Exit For
                                        End If
                                    End If
                                Next

                            ' Text file queries are placed under their connection node, where the
                            ' getter reads them back.
                            Case enumConnectionTypes.TextFile
                                For Each treeConnection As TreeNode In tnTextfile.Nodes
                                    Dim dc As DataConnection
                                    If treeConnection.Tag IsNot Nothing Then
                                        dc = CType(treeConnection.Tag, DataConnection)
                                        ' Example: a text file query with ConnectionID 4 attaches
                                        ' under the text file connection node whose Tag has ID 4,
                                        ' and the getter later reads it back right after that
                                        ' connection.
                                        If dcConnection.ConnectionID = dc.ID Then
                                            Dim q As New TreeNode
                                            q.Text = dcConnection.Name
                                            q.Tag = dcConnection
                                            treeConnection.Nodes.Add(q)
                                            Exit For
                                        End If
                                    End If
                                Next

                            ' XML queries search only the XML connection nodes added earlier in
                            ' this same pass or already present in the tree.
                            Case enumConnectionTypes.XMLFile
                                For Each treeConnection As TreeNode In tnXML.Nodes
                                    Dim dc As DataConnection
                                    If treeConnection.Tag IsNot Nothing Then
                                        dc = CType(treeConnection.Tag, DataConnection)
                                        If dcConnection.ConnectionID = dc.ID Then
                                            Dim q As New TreeNode
                                            q.Text = dcConnection.Name
                                            q.Tag = dcConnection
                                            treeConnection.Nodes.Add(q)
                                            Exit For
                                        End If
                                    End If
                                Next

                            ' The same null check as for the connection case. Without the category
                            ' node, RSS queries are skipped.
                            Case enumConnectionTypes.RSSFeed
                                If tnRSSFeed IsNot Nothing Then
                                    For Each treeConnection As TreeNode In tnRSSFeed.Nodes
                                        Dim dc As DataConnection
                                        If treeConnection.Tag IsNot Nothing Then
                                            dc = CType(treeConnection.Tag, DataConnection)
                                            ' RSS queries match by ID exactly as the database
                                            ' categories do once the category node exists.
                                            If dcConnection.ConnectionID = dc.ID Then
                                                Dim q As New TreeNode
                                                q.Text = dcConnection.Name
                                                q.Tag = dcConnection
                                                treeConnection.Nodes.Add(q)
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If

                            ' Twitter queries attach under the matching Twitter connection node,
                            ' so the getter later lists them right after that connection.
                            Case enumConnectionTypes.Twitter
                                For Each treeConnection As TreeNode In tnTwitter.Nodes
                                    Dim dc As DataConnection
                                    If treeConnection.Tag IsNot Nothing Then
                                        dc = CType(treeConnection.Tag, DataConnection)
                                        If dcConnection.ConnectionID = dc.ID Then
                                            Dim q As New TreeNode
                                            q.Text = dcConnection.Name
                                            q.Tag = dcConnection
                                            treeConnection.Nodes.Add(q)
                                            Exit For
                                        End If
                                    End If
                                Next

                            ' JSON queries search the JSON connection nodes by ID and stop at the
                            ' first match.
                            Case enumConnectionTypes.JSONFile
                                For Each treeConnection As TreeNode In tnJSON.Nodes
                                    Dim dc As DataConnection
                                    If treeConnection.Tag IsNot Nothing Then
                                        dc = CType(treeConnection.Tag, DataConnection)
                                        If dcConnection.ConnectionID = dc.ID Then
                                            Dim q As New TreeNode
                                            q.Text = dcConnection.Name
                                            q.Tag = dcConnection
                                            treeConnection.Nodes.Add(q)
                                            Exit For
                                        End If
                                    End If
                                Next
                            ' oData queries follow the same ID lookup within the oData category.
                            Case enumConnectionTypes.oData
                                For Each treeConnection As TreeNode In tnoData.Nodes
                                    Dim dc As DataConnection
                                    If treeConnection.Tag IsNot Nothing Then
                                        dc = CType(treeConnection.Tag, DataConnection)
                                        If dcConnection.ConnectionID = dc.ID Then
                                            Dim q As New TreeNode
                                            q.Text = dcConnection.Name
                                            q.Tag = dcConnection
                                            treeConnection.Nodes.Add(q)
                                            Exit For
                                        End If
                                    End If
                                Next
                            ' These types have no connection node. The entry is placed directly
                            ' under its category node, where the getter's flat loop reads it back
                            ' with its Level unchanged.
                            Case enumConnectionTypes.DynamicLikes
                                Dim q As New TreeNode
                                q.Text = dcConnection.Name
                                q.Tag = dcConnection
                                tnDynamicLikes.Nodes.Add(q)
                            ' DynamicNews entries go straight under their category, with no
                            ' ConnectionID lookup, matching the getter's flat loop for this
                            ' category.
                            Case enumConnectionTypes.DynamicNews
                                Dim q As New TreeNode
                                q.Text = dcConnection.Name
                                q.Tag = dcConnection
                                tnDynamicNews.Nodes.Add(q)
                            ' DataPointWeather entries are placed flat in the same way, one node
                            ' per entry.
                            Case enumConnectionTypes.DataPointWeather
                                Dim q As New TreeNode
                                q.Text = dcConnection.Name
                                q.Tag = dcConnection
                                tnDataPointWeather.Nodes.Add(q)
                            ' DynamicWeather entries are placed flat too, so any ConnectionID they
                            ' carry is kept but never used to find a parent.
                            Case enumConnectionTypes.DynamicWeather
                                Dim q As New TreeNode
                                q.Text = dcConnection.Name
                                q.Tag = dcConnection
                                tnDynamicWeather.Nodes.Add(q)

                            ' Same flat placement as the Dynamic types above: no parent lookup and
                            ' no ConnectionID.
                            Case enumConnectionTypes.DynamicWeatherForecastIO
                                Dim q As New TreeNode
                                q.Text = dcConnection.Name
                                q.Tag = dcConnection
                                tnDynamicWeatherForecastIO.Nodes.Add(q)
                            ' Google Calendar entries are placed flat, one node per entry directly
                            ' under the category node.
                            Case enumConnectionTypes.GoogleCalendar
                                Dim q As New TreeNode
                                q.Text = dcConnection.Name
                                q.Tag = dcConnection
                                tnGoogleCalendar.Nodes.Add(q)

                            ' Same flat placement. The getter reads it back only while
                            ' tnGoogleSheets exists.
                            Case enumConnectionTypes.GoogleSheets
                                Dim q As New TreeNode
                                q.Text = dcConnection.Name
                                q.Tag = dcConnection
                                tnGoogleSheets.Nodes.Add(q)

                            ' SharePoint queries search the SharePoint connection nodes by ID, as
                            ' the database categories do.
                            Case enumConnectionTypes.MicrosoftSharePoint
                                For Each treeConnection As TreeNode In tnMicrosoftSharePoint.Nodes
                                    Dim dc As DataConnection
                                    If treeConnection.Tag IsNot Nothing Then
                                        dc = CType(treeConnection.Tag, DataConnection)
                                        If dcConnection.ConnectionID = dc.ID Then
                                            Dim q As New TreeNode
                                            q.Text = dcConnection.Name
                                            q.Tag = dcConnection
                                            treeConnection.Nodes.Add(q)
                                            Exit For
                                        End If
                                    End If
                                Next

                            ' Exchange queries attach under the Exchange connection node with the
                            ' matching ID, or are not shown if none matches.
                            Case enumConnectionTypes.MicrosoftExchange
                                For Each treeConnection As TreeNode In tnMicrosoftExchange.Nodes
                                    Dim dc As DataConnection
                                    If treeConnection.Tag IsNot Nothing Then
                                        dc = CType(treeConnection.Tag, DataConnection)
                                        If dcConnection.ConnectionID = dc.ID Then
                                            Dim q As New TreeNode
                                            q.Text = dcConnection.Name
                                            q.Tag = dcConnection
                                            treeConnection.Nodes.Add(q)
                                            Exit For
                                        End If
                                    End If
                                Next
                            ' Outlook queries skip the ID lookup and are appended directly under
                            ' the category node, beside the Outlook connection nodes. The getter's
                            ' Outlook loop then reads them from that same collection.
                            Case enumConnectionTypes.MicrosoftOutlook
                                Dim q As New TreeNode
                                q.Text = dcConnection.Name
                                q.Tag = dcConnection
                                tnMicrosoftOutlook.Nodes.Add(q)
                            ' Yammer queries, unlike Outlook ones, are matched to their connection
                            ' node by ID before being added.
                            Case enumConnectionTypes.MicrosoftYammer
                                For Each treeConnection As TreeNode In tnMicrosoftYammer.Nodes
                                    Dim dc As DataConnection
                                    If treeConnection.Tag IsNot Nothing Then
                                        dc = CType(treeConnection.Tag, DataConnection)
                                        If dcConnection.ConnectionID = dc.ID Then
                                            Dim q As New TreeNode
                                            q.Text = dcConnection.Name
                                            q.Tag = dcConnection
                                            treeConnection.Nodes.Add(q)
                                            Exit For
                                        End If
                                    End If
                                Next
                            ' The OPC lookup matches queries to connection nodes by ID, like the
                            ' database types.
                            Case enumConnectionTypes.OPC
                                For Each treeConnection As TreeNode In tnOPC.Nodes
                                    Dim dc As DataConnection
                                    If treeConnection.Tag IsNot Nothing Then
                                        dc = CType(treeConnection.Tag, DataConnection)
                                        If dcConnection.ConnectionID = dc.ID Then
                                            Dim q As New TreeNode
                                            q.Text = dcConnection.Name
                                            q.Tag = dcConnection
                                            treeConnection.Nodes.Add(q)
                                            Exit For
                                        End If
                                    End If
                                Next
                            ' DynamicNewsV2 entries go flat under their category, like the other
                            ' Dynamic types.
                            Case enumConnectionTypes.DynamicNewsV2
                                Dim q As New TreeNode
                                q.Text = dcConnection.Name
                                q.Tag = dcConnection
                                tnDynamicNews2.Nodes.Add(q)
                        End Select

                End Select

            Next

            ' Sorting runs only after every entry has been added, so each call sees its full child
            ' list. Query attachment above never depends on sort order, since it matches by ID.
            ' SortNodes is called on nodes at the top three depths only, and nodes below that are
            ' not passed to it.
            For Each tn As TreeNode In TreeViewConnections.Nodes
                ' Sorting a root node finishes before its child collection is enumerated on the
                ' next line, so any reordering of its own children happens outside that loop.
                SortNodes(tn)
                ' Each call sorts the children of tn1 rather than tn.Nodes itself, so the
                ' collection being enumerated here is not reordered during the loop.
                For Each tn1 As TreeNode In tn.Nodes
                    SortNodes(tn1)
                    For Each tn2 As TreeNode In tn1.Nodes
                        SortNodes(tn2)
                    Next
                Next
            Next

            ' Expanding runs last so that every category, connection and query is visible in its
            ' sorted order when the window opens.
            TreeViewConnections.ExpandAll()

        End Set
    End Property


End Class
