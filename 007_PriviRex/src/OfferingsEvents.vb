Imports System.EnterpriseServices

Namespace PriviRex

    ' Defining the interface for the publisher
    Public Interface IOfferingEvents
        ''' <summary>
        ''' Subscribers implement this interface to receive NewClass and ClassCancelled calls.
        ''' </summary>
        Sub NewClass(ByVal classID As Integer, ByVal location As Integer)
        Sub ClassCancelled(ByVal classID As Integer, ByVal location As Integer)
    End Interface


    ' Defining the concrete publisher class.
    ' Defined as a Serviced Component marked as a COM+ event class
    <EventClass()> Public Class OfferingsEvents
        Inherits ServicedComponent
        Implements IOfferingEvents

        Public Sub NewClass(ByVal classID As Integer, ByVal location As Integer) Implements IOfferingEvents.NewClass

        End Sub
        Public Sub ClassCancelled(ByVal classID As Integer, ByVal location As Integer) Implements IOfferingEvents.ClassCancelled

        End Sub
    End Class
End Namespace
