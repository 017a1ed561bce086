Namespace GaoDe
''' <summary>
''' Holds one reverse-geocoding result as a tree: success, status and info at the top, then
''' regeocode, its addresscomp and that component's StreetNum. Every property here is a bare get/set
''' over a private field with no checks, so any value, Nothing included, is stored and returned as
''' is.
''' </summary>
<Serializable()>
Public Class GaoDeAddrResult
    ''' <summary>
    ''' successValue is set by ClassGetGaoDeAddrSync.GetAddr after its wait, not by the event
    ''' handler: True when a result arrived within 10 seconds, False after a timeout or exception.
    ''' </summary>
    Private successValue As Boolean
    ''' <summary>
    ''' status and info are kept as given; nothing in these classes reads or interprets them.
    ''' </summary>
    Private statusValue As String
    Private infoValue As String
    ''' <summary>
    ''' Created up front so that a new instance can be read through
    ''' regeocode.addressComponent.streetNumber without hitting Nothing. A setter can still store
    ''' Nothing.
    ''' </summary>
    Private regeocodeValue As regeocode = New regeocode()

    ' <summary>  
    ' t_构建是否成功  
    ' </summary>  
    Public Property success() As Boolean

        Get
            Return Me.successValue
        End Get

        Set(ByVal value As Boolean)
            Me.successValue = value
        End Set

    End Property
    Public Property status() As String

        Get
            Return Me.statusValue
        End Get

        Set(ByVal value As String)
            Me.statusValue = value
        End Set

    End Property
    Public Property info() As String

        Get
            Return Me.infoValue
        End Get

        Set(ByVal value As String)
            Me.infoValue = value
        End Set

    End Property
    ''' <summary>
    ''' Assigning Nothing here removes the default regeocode, and any later
    ''' regeocode.addressComponent access then throws a NullReferenceException.
    ''' </summary>
    Public Property regeocode() As regeocode

        Get
            Return Me.regeocodeValue
        End Get

        Set(ByVal value As regeocode)
            Me.regeocodeValue = value
        End Set

    End Property

End Class
''' <summary>
''' Address parts of a regeocode. String fields start as Nothing, while cityValue starts as a bare
''' Object and streetNumberValue as an empty StreetNum, so those two differ from the rest on a new
''' instance.
''' </summary>
<Serializable()>
Public Class addresscomp
    Private provinceValue As String
    ''' <summary>
    ''' city, neighborhood, building, businessAreas and the StreetNum fields are typed Object, so
    ''' any value shape can be stored. Check the runtime type before treating one as text.
    ''' </summary>
    Private cityValue As Object = New Object()
    Private cityCodeValue As String
    Private districtValue As String
    Private adcodeValue As String
    Private townshipValue As String
    ''' <summary>
    ''' neighborhood, building and businessAreas start as Nothing, unlike city, so a Nothing check
    ''' suits these three but not city.
    ''' </summary>
    Private neighborhoodValue As Object
    Private buildingValue As Object
    ''' <summary>
    ''' Created up front, so streetNumber.ToString() on a new instance returns an empty string,
    ''' because String.Format writes each Nothing field as nothing.
    ''' </summary>
    Private streetNumberValue As StreetNum = New StreetNum()
    Private businessAreasValue As Object


    Public Property province() As String

        Get
            Return Me.provinceValue
        End Get

        Set(ByVal value As String)
            Me.provinceValue = value
        End Set

    End Property
    ''' <summary>
    ''' On a new instance this returns the bare Object from the field initializer, which is neither
    ''' Nothing nor a String; its ToString gives only a type name.
    ''' </summary>
    Public Property city() As Object

        Get
            Return Me.cityValue
        End Get

        Set(ByVal value As Object)
            Me.cityValue = value
        End Set

    End Property
    Public Property citycode() As String

        Get
            Return Me.cityCodeValue
        End Get

        Set(ByVal value As String)
            Me.cityCodeValue = value
        End Set

    End Property
    Public Property district() As String

        Get
            Return Me.districtValue
        End Get

        Set(ByVal value As String)
            Me.districtValue = value
        End Set

    End Property
    Public Property adcode() As String

        Get
            Return Me.adcodeValue
        End Get

        Set(ByVal value As String)
            Me.adcodeValue = value
        End Set

    End Property
    Public Property township() As String

        Get
            Return Me.townshipValue
        End Get

        Set(ByVal value As String)
            Me.townshipValue = value
        End Set

    End Property
    Public Property neighborhood() As Object

        Get
            Return Me.neighborhoodValue
        End Get

        Set(ByVal value As Object)
            Me.neighborhoodValue = value
        End Set

    End Property
    Public Property building() As Object

        Get
            Return Me.buildingValue
        End Get

        Set(ByVal value As Object)
            Me.buildingValue = value
        End Set

    End Property
    ''' <summary>
    ''' The setter accepts Nothing, after which a caller's streetNumber.ToString() throws instead of
    ''' returning an empty string.
    ''' </summary>
    Public Property streetNumber() As StreetNum

        Get
            Return Me.streetNumberValue
        End Get

        Set(ByVal value As StreetNum)
            Me.streetNumberValue = value
        End Set

    End Property
    Public Property businessAreas() As Object

        Get
            Return Me.businessAreasValue
        End Get

        Set(ByVal value As Object)
            Me.businessAreasValue = value
        End Set

    End Property

    ''' <summary>
    ''' Returns only the type name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return MyBase.ToString()
    End Function
End Class
''' <summary>
''' Street-number detail of an addresscomp: five Object fields, all Nothing on a new instance,
''' combined only by ToString.
''' </summary>
<Serializable()>
Public Class StreetNum

    Private distanceValue As Object
    Private directionValue As Object
    Private locationValue As Object
    Private numberValue As Object
    Private streetValue As Object



    ''' <summary>
    ''' Joins street, number, location, direction and distance with no separators, and a field
    ''' holding Nothing adds nothing. For example, street "Main St" and number "12" give "Main St12"
    ''' followed by the remaining fields.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Each argument is rendered by its own ToString, so a non-text value such as an array
        ' appears as its type name, while an Integer number of 12 appears as 12.
        Return String.Format("{0}{1}{2}{3}{4}", Me.street, Me.number, Me.location, Me.direction, Me.distance)
    End Function
    Public Property distance() As Object

        Get
            Return Me.distanceValue
        End Get

        Set(ByVal value As Object)
            Me.distanceValue = value
        End Set

    End Property
    Public Property direction() As Object

        Get
            Return Me.directionValue
        End Get

        Set(ByVal value As Object)
            Me.directionValue = value
        End Set

    End Property
    Public Property location() As Object

        Get
            Return Me.locationValue
        End Get

        Set(ByVal value As Object)
            Me.locationValue = value
        End Set

    End Property
    Public Property number() As Object

        Get
            Return Me.numberValue
        End Get

        Set(ByVal value As Object)
            Me.numberValue = value
        End Set

    End Property
    Public Property street() As Object

        Get
            Return Me.streetValue
        End Get

        Set(ByVal value As Object)
            Me.streetValue = value
        End Set

    End Property
End Class
''' <summary>
''' Middle level of the tree: addressComponent, formatted_address and three arrays.
''' formatted_address is stored separately; nothing here builds it from addressComponent, so the two
''' can disagree.
''' </summary>
<Serializable()>
Public Class regeocode
    ''' <summary>
    ''' Created up front, so addressComponent is never Nothing on a new instance.
    ''' </summary>
    Private addressComponentValue As addresscomp = New addresscomp()
    Private formatted_addressValue As String
    ''' <summary>
    ''' These arrays are Nothing until assigned, so check them before iterating.
    ''' </summary>
    Private poisValue() As poi
    Private roadsValue() As basicAddr
    Private roadintersValue() As roadinter


    ''' <summary>
    ''' The setter accepts Nothing, replacing the default addresscomp, so callers reading
    ''' addressComponent after a setter call must allow for that.
    ''' </summary>
    Public Property addressComponent() As addresscomp

        Get
            Return Me.addressComponentValue
        End Get

        Set(ByVal value As addresscomp)
            Me.addressComponentValue = value
        End Set

    End Property
    Public Property formatted_address() As String

        Get
            Return Me.formatted_addressValue
        End Get

        Set(ByVal value As String)
            Me.formatted_addressValue = value
        End Set

    End Property
    ''' <summary>
    ''' Arrays are reference types, so the getter hands back the stored array itself, and changing
    ''' its elements changes this result's contents.
    ''' </summary>
    Public Property pois() As poi()

        Get
            Return Me.poisValue
        End Get

        Set(ByVal value As poi())
            Me.poisValue = value
        End Set

    End Property
    Public Property roads() As basicAddr()

        Get
            Return Me.roadsValue
        End Get

        Set(ByVal value As basicAddr())
            Me.roadsValue = value
        End Set

    End Property
    Public Property roadinters() As roadinter()

        Get
            Return Me.roadintersValue
        End Get

        Set(ByVal value As roadinter())
            Me.roadintersValue = value
        End Set

    End Property

End Class

End Namespace
