Imports System.Globalization
Imports System.Threading
Imports ADECommon
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument

''' <summary>
''' Starts ModuleADE in the example host with a separate ADE data source, logs the values given
''' on the command line into a data point linked to an element, as the ADE service would, and
''' prints what reaches the host.
''' </summary>
Module Program

    Sub Main(args As String())
        Dim host As New Host(New ISHSqlServerDS("ADE"))
        Dim started = Now
        AddHandler ModuleADE.DataChanged, Sub(sender, e) Console.WriteLine($"DataChanged after {(Now - started).TotalSeconds:0.0} s ({e.Info})")

        Using adeModule = host.StartModule()
            For Each name In {Commands.ADE_NodeConfig, Commands.ADE_NodeAssign}
                Console.WriteLine($"Command {name}: {host.AppSpace.GetCommand(name)?.Text}")
            Next
            For Each source As DataRow In DataInterface.GetSources().Rows
                Console.WriteLine($"Log source {source("SourceId")}: {source("Name")}")
            Next
            Console.WriteLine($"Data providers: {String.Join(", ", host.PlugInManager.ElementsDataProviders.Keys)}")

            Dim sourceId = DataInterface.GetSourceId(host.AppSpace.Id)
            Dim nodeId = DataInterface.CreateNode(sourceId, "P1", "Druck Kessel 1", "", LogValueTypes.FloatValue, NodeTypes.Value)
            DataInterface.AssignNodeToHID(sourceId, nodeId, "=K1")
            started = Now
            For Each value In args
                DataInterface.SetNodeValue(sourceId, nodeId, LogValueTypes.FloatValue, Double.Parse(value, CultureInfo.InvariantCulture), Nothing, Now)
                Console.WriteLine($"Logged {value}")
            Next

            Thread.Sleep(3000)
            For Each published In XMLDoc.CurrentXMLDoc.ElementValues
                Console.WriteLine($"Published to the document: {published.Key} = {published.Value}")
            Next
        End Using
    End Sub

End Module
