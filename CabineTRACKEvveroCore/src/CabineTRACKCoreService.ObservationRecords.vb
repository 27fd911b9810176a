' Writes observation and child label records to the database through a SqlCommand passed in by the
' caller, reusing that one command for every call by clearing its parameters and setting SQL text
' taken from Config. Each function returns True only when the statement affects exactly one row.
' Any exception is logged with the record's text and turned into False, so callers get a Boolean
' rather than a throw. InsertObservation and UpdateObservation both work on an Observation, but
' the update needs its Location to be set.
Imports System.Drawing.Printing
Imports System.ServiceModel
Imports System.ServiceModel.Discovery
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.ServiceProcess
Imports Westwind.Utilities
Imports Westwind.Utilities.Configuration
Imports RenleTro.Logger
Imports RenleTro.CabineTRACK.Evvero.Core

Partial Public Class CabineTRACKCoreService
    Implements ICoreService

#Region " Private Methods "


    ''' <summary>
    ''' Stores an observation's timestamp, identifier and RFID EPC. Zero rows affected, or two, both
    ''' give False.
    ''' </summary>
    Private Function InsertObservation(dbCmd As SqlClient.SqlCommand, observation As Observation) As Boolean

        Dim result = False

        Try

            ' The command is shared between calls, so without this clear the parameters from an
            ' earlier call would be sent along with this SQL.
            dbCmd.Parameters.Clear()
            dbCmd.CommandText = Config.ObservationInsertSQL

            dbCmd.Parameters.AddWithValue(Config.ParamNameObservationTime, observation.Timestamp)
            dbCmd.Parameters.AddWithValue(Config.ParamNameID, observation.Identifier)
            dbCmd.Parameters.AddWithValue(Config.ParamNameRFIDEPC, observation.RFIDEPC)

            result = (dbCmd.ExecuteNonQuery() = 1)

        Catch ex As Exception

            result = False
            Log(LogLevel.Error, "Error found inserting observation in database for: {0} {1}", {observation.ToString(), ex.Message})

        End Try

        Return result

    End Function


    ''' <summary>
    ''' Writes the observation's location details with Config.ObservationUpdateSQL and reports True
    ''' only for a single affected row.
    ''' </summary>
    Private Function UpdateObservation(dbCmd As SqlClient.SqlCommand, observation As Observation) As Boolean

        Dim result = False

        Try

            dbCmd.Parameters.Clear()
            dbCmd.CommandText = Config.ObservationUpdateSQL

            ' With no Location, no parameters are added and the command is never run, so the
            ' function returns False without touching the database.
            If observation.Location IsNot Nothing Then

                dbCmd.Parameters.Add(CreateParameter(Config.ParamNameLocationName, observation.Location.Name))
                dbCmd.Parameters.Add(CreateParameter(Config.ParamNameLocationID, observation.Location.Identifier))
                ' Component width and height are read from the observation itself, while the other
                ' values here come from its Location.
                dbCmd.Parameters.Add(CreateParameter(Config.ParamNameComponentWidth, observation.ComponentWidth))
                dbCmd.Parameters.Add(CreateParameter(Config.ParamNameComponentHeight, observation.ComponentHeight))
                dbCmd.Parameters.Add(CreateParameter(Config.ParamNameLocationRecords, observation.Location.Records, Config.DefaultParameterSize, True))
                dbCmd.Parameters.Add(CreateParameter(Config.ParamNameLocationTimestamp, observation.Location.Timestamp))
                dbCmd.Parameters.Add(CreateParameter(Config.ParamNameQuantity, observation.Location.Quantity))
                dbCmd.Parameters.Add(CreateParameter(Config.ParamNameLocationDescription, observation.Location.Description))

                result = True

            Else

                result = False

            End If

            ' This gate lets the missing-Location case skip execution, while a present Location
            ' still goes through the one-row check.
            If result Then
                result = (dbCmd.ExecuteNonQuery() = 1)
            End If

        Catch ex As Exception

            result = False
            Log(LogLevel.Error, "Error found updating location record in database for: {0} {1}", {observation.ToString(), ex.Message})

        End Try

        Return result

    End Function


    ''' <summary>
    ''' Inserts a child label record with Config.ObservationRecordInsertSQL, following the same
    ''' one-row success rule as the observation functions.
    ''' </summary>
    Private Function InsertChildLabel(dbCmd As SqlClient.SqlCommand, takeawayItem As ChildLabelRecord) As Boolean

        Dim result = False

        ' A Nothing record returns False before the command is cleared, so the command keeps
        ' whatever parameters it already had.
        If takeawayItem Is Nothing Then Return result

        Try

            dbCmd.Parameters.Clear()
            dbCmd.CommandText = Config.ObservationRecordInsertSQL

            dbCmd.Parameters.AddWithValue(Config.ParamNameOrderNumber, takeawayItem.OrderNumber)
            dbCmd.Parameters.AddWithValue(Config.ParamNameChildNumber, takeawayItem.ChildNumber)
            dbCmd.Parameters.AddWithValue(Config.ParamNameQuantity, takeawayItem.Quantity)
            dbCmd.Parameters.AddWithValue(Config.ParamNameItemNumber, takeawayItem.ItemNumber)
            ' The record's Identifier is bound to the label parameter, and its CreateTime is bound
            ' to the timestamp parameter.
            dbCmd.Parameters.AddWithValue(Config.ParamNameLabel, takeawayItem.Identifier)
            dbCmd.Parameters.AddWithValue(Config.ParamNameRFIDEPC, takeawayItem.RFIDEPC)
            dbCmd.Parameters.AddWithValue(Config.ParamNameTimestamp, takeawayItem.CreateTime)
            dbCmd.Parameters.Add(CreateParameter(Config.ParamNamePlantItemName, takeawayItem.PlantItemName, Config.DefaultParameterSize, True))
            dbCmd.Parameters.Add(CreateParameter(Config.ParamNameProductionNumber, takeawayItem.ProductionNumber))
            dbCmd.Parameters.Add(CreateParameter(Config.ParamNameOrderQuantity, takeawayItem.OrderQuantity))
            dbCmd.Parameters.Add(CreateParameter(Config.ParamNameUnitOfMeasure, takeawayItem.UnitOfMeasure, Config.DefaultParameterSize, True))
            result = (dbCmd.ExecuteNonQuery() = 1)

        Catch ex As Exception

            result = False
            Log(LogLevel.Error, "Error found inserting take away label record in database for: {0} {1}", {takeawayItem.ToString(), ex.Message})

        End Try

        Return result

    End Function


#End Region


End Class
