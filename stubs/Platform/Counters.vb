' Stand-in for the maker's platform counters (durations and counter sets): only what the console calls.
Namespace Telroro.Framework.Platform.CommonHelpers.Counters

    Public Interface IDurationCounter
        Sub Start()
        Sub [Stop]()
        ReadOnly Property DurationInSeconds As Decimal
    End Interface

    Public NotInheritable Class DurationCounterFactory
        Public Shared Function Create() As IDurationCounter
            Return New DurationCounter()
        End Function

        ''' <summary>Start begins a new measure; the duration is the time between Start and Stop.</summary>
        Private Class DurationCounter
            Implements IDurationCounter
            Private ReadOnly watch As New Stopwatch()

            Public Sub Start() Implements IDurationCounter.Start
                watch.Restart()
            End Sub

            Public Sub [Stop]() Implements IDurationCounter.Stop
                watch.Stop()
            End Sub

            Public ReadOnly Property DurationInSeconds As Decimal Implements IDurationCounter.DurationInSeconds
                Get
                    Return CDec(watch.ElapsedMilliseconds) / 1000D
                End Get
            End Property
        End Class
    End Class

End Namespace

Namespace Telroro.Framework.Platform.CommonHelpers.Counters.Administration

    Public Interface ICountersAdministration
        Sub AddCounterValue(ByVal setGID As Guid, ByVal counterGID As Guid, ByVal value As Decimal)
        Function ToXml(ByVal setGID As Guid) As String
    End Interface

End Namespace

Namespace Telroro.Framework.Platform.CommonHelpers

    Public NotInheritable Class CounterHelper
        Public Shared ReadOnly Property InstrumentationSetGID As Guid = New Guid("4b0d3c1e-6f3a-4f7e-9a51-2d7c8e1f0a63")

        ''' <summary>One administration per counter set, kept for the process.</summary>
        Public NotInheritable Class CountersAdministration
            Implements Counters.Administration.ICountersAdministration
            Private Shared ReadOnly sets As New Dictionary(Of Guid, CountersAdministration)
            Private ReadOnly values As New Dictionary(Of Guid, Decimal)

            Public Shared Function [Select](ByVal setGID As Guid) As Counters.Administration.ICountersAdministration
                SyncLock sets
                    If Not sets.ContainsKey(setGID) Then sets.Add(setGID, New CountersAdministration())
                    Return sets(setGID)
                End SyncLock
            End Function

            Public Sub AddCounterValue(ByVal setGID As Guid, ByVal counterGID As Guid, ByVal value As Decimal) Implements Counters.Administration.ICountersAdministration.AddCounterValue
                Dim current As Decimal = 0D
                values.TryGetValue(counterGID, current)
                values(counterGID) = current + value
            End Sub

            ''' <summary>DataSet XML with its schema: table Counters with GID and Value (invariant culture).</summary>
            Public Function ToXml(ByVal setGID As Guid) As String Implements Counters.Administration.ICountersAdministration.ToXml
                Dim ds As New DataSet("CounterSet")
                Dim table As DataTable = ds.Tables.Add("Counters")
                table.Columns.Add("GID", GetType(String))
                table.Columns.Add("Value", GetType(String))
                For Each pair As KeyValuePair(Of Guid, Decimal) In values
                    table.Rows.Add(pair.Key.ToString(), pair.Value.ToString(Globalization.CultureInfo.InvariantCulture))
                Next
                Dim writer As New IO.StringWriter()
                ds.WriteXml(writer, XmlWriteMode.WriteSchema)
                Return writer.ToString()
            End Function
        End Class
    End Class

End Namespace
