Imports DalbeBex.DataStructures

''' <summary>
''' Contains all the pieces for SQL semantics. Creates a DB object to store
''' whatever is going to be searched for and a processor object to hadle the
''' actual searching.
''' </summary>
''' <remarks>Right now, the DalbeBex app is a search application that includes
''' a client for each of the gnutella networks like LimeWire. To continue
''' development, I am implementing a rudimentary database to allow SQL semantics
''' inside the application. Once that is refined, I'll start modifying the
''' network classes.</remarks>

Namespace Library.SQL

	Public Class SQL

        Public MyDB As DB

        Private MyProcessor As Processor

        Public Sub New()
            MyDB = New DB
            MyProcessor = New Processor(MyDB)
        End Sub

        ''' <summary>
        ''' Ties together the query and database classes.
        ''' </summary>
        Public Function Search(ByVal TheGeneralQuery As String, ByVal TheSchemaQuery As Schema.Schema) As File()
            Dim GeneralQ As Query = Nothing
            Dim SchemaQ As Query = Nothing
            Dim SchemaQListDict As Collections.Specialized.ListDictionary

            If TheGeneralQuery IsNot Nothing Then
                GeneralQ = New Query(TheGeneralQuery)
            End If

            If TheSchemaQuery IsNot Nothing Then
                ' Create a ListDictionary with each SchemaItem name as a key
                ' and each SchemaItem value as a corresponding list of
                ' tokens.
                Dim Anames() As String = Nothing
                Dim Avalues() As String = Nothing
                SchemaQListDict = New Collections.Specialized.ListDictionary
                TheSchemaQuery.GetAll(Anames, Avalues)
                Dim j As Integer
                ' GetAll fills Anames and Avalues in the same order under one lock, so index j
                ' pairs each schema item name with its own value string. Each value is tokenized
                ' separately, so its quotes, minus signs and minimum length apply per item.
                For j = 0 To Anames.Length - 1
                    SchemaQ = New Query(Avalues(j))
                    If SchemaQ IsNot Nothing Then
                        ' The names come from the keys of the schema's own ListDictionary, so they
                        ' are unique and Add will not meet a duplicate key.
                        SchemaQListDict.Add(Anames(j), SchemaQ)
                    End If
                Next

                ' The schema branch always returns here, even when TheGeneralQuery is Nothing. The
                ' processor then runs a schema-only search.
                Return MyProcessor.ProcessQuery(GeneralQ, TheSchemaQuery.SchemaType, SchemaQListDict)
            End If

            ' With no schema, both schema arguments are Nothing. If GeneralQ is also Nothing, the
            ' processor returns Nothing.
            Return MyProcessor.ProcessQuery(GeneralQ, Nothing, Nothing)
        End Function

	End Class

End Namespace
