' Keeps one Record$Location row as properties on a clsLocation subclass and writes it back
' together with its history, constituency and mapping rows. A caller either fills the properties
' or loads them with GetLocationById, which passes the first row to Initialise_Location. The
' caller then calls CreateLocation, UpdateLocation or DeleteLocation, each of which runs its steps
' between BeginTransaction and CommitTransaction or RollBackTransaction and reports failure
' through VErr. Setters with a change flag raise it once the object has a LocationID above 0, and
' UpdateLocation writes the row and history only when PropertyChanged finds a flag set. The
' remaining functions build queries over locations, mappings, constituencies and the
' Record$LocationOPT hierarchy, and GetLocationByName and GetLocationMappingID insert a row when
' their lookup finds none. ID lists pass through ToIdList and sort text through IsSortList before
' either is joined into SQL.
Imports System
Imports System.Data
Imports System.Diagnostics
Imports System.Globalization
Imports RALNETEC.DataAccess
Imports RALNETEC.Utility
Imports CoUtility

#If ExcludeClass = "FALSE" Then
''' <summary>
''' LocationID and ParentLocationID are read and written through the base class ID and ParentID, so
''' every MyBase call in this class sees the same identity and parent as the SQL built here.
''' </summary>
Public Class VRecordLocation
    Inherits clsLocation
    Implements IDisposable
    Private Const CnstClsIdVidya As Integer = 6
    Private Const CnstSubClassIDRecord As Long = 9
    Private Const CnstTypeIDLocation As Long = 8
    ''' <summary>
    ''' GetLocationByName compares a type with SUB_DIVISION to pick the group: any value above 5
    ''' (STATE to BLOCK) gets GROUP_TYPE.PLACE and anything else gets OFFICE. GetDivisions writes
    ''' the raw numbers 1 to 4 into its SQL instead of these names.
    ''' </summary>
    Public Enum LOCATION_TYPE
        EinC = 1
        ZONE = 2
        CIRCLE = 3
        DIVISION = 4
        SUB_DIVISION = 5
        STATE = 6
        DISTRICT = 7
        CITY = 8
        TEHSIL = 9
        VILLAGE = 10
        BLOCK = 11
    End Enum

    ''' <summary>
    ''' All (0) means no filter in GetLocations. Any other member is written into the SQL as its
    ''' number and compared with Loc.GroupType. DuplicateName and DuplicateShortName also scope by
    ''' group, so one name may exist once per group and type.
    ''' </summary>
    Public Enum GROUP_TYPE
        All = 0
        OFFICE = 1
        PLACE = 2
        EXTERNALDEPARTMENT = 3
    End Enum

    ''' <summary>
    ''' UpdateLocation compares Status with ACTUAL_UPDATE: that value rewrites the newest history
    ''' row, and every other value appends a new one. GetLocationByName creates its locations with
    ''' CREATE.
    ''' </summary>
    Public Enum STATUS_TYPE
        CREATE = 1
        UPDATE = 2
        DELETE = 3
        ACTUAL_UPDATE = 4
    End Enum

    Public Enum CATEGORY_LEVEL
        CHILD = 1
        PARENT = 2
    End Enum

    Private _miLocationHistID As Integer
    Private _msLocationShortName As String
    ''' <summary>
    ''' Each _mb...Changed flag pairs with the field above it. Only that property's setter sets it,
    ''' and only when the object already has a LocationID above 0 and the value differs, so filling
    ''' a new object never marks anything as changed.
    ''' </summary>
    Private _mbLocationShortNameChanged As Boolean
    Private _msLocationName As String
    Private _mbLocationNameChanged As Boolean
    ''' <summary>
    ''' Typed Integer, so LocationType accepts any integer, not only LOCATION_TYPE members, and that
    ''' number is written straight into the SQL.
    ''' </summary>
    Private _mbtLocationType As Integer
    Private _mbLocationTypeChanged As Boolean
    Private _mbtGroupType As Byte
    Private _mbGroupTypeChanged As Boolean
    Private _miLocMapID As Integer
    Private _mbLocMapIDchanged As Boolean
    Private _mbParentLocationIDChanged As Boolean
    Private _mdtFormationDate As Date
    Private _mbFormationDateChanged As Boolean
    Private _msFormationOrderRef As String
    Private _mbFormationOrderRefChanged As Boolean
    Private _mdtFormationOrderDate As Date
    Private _mbFormationOrderDateChanged As Boolean
    Private _mbtContactClsID As Byte
    Private _mbContactClsIDChanged As Boolean
    Private _miContactID As Integer
    Private _mbContactIDChanged As Boolean
    Private _mbtCityClass As Byte
    Private _mbCityClassChanged As Integer
    Private _mdArea As Decimal
    Private _mbAreaChanged As Boolean
    Private _miAreaUnit As Integer
    Private _mbAreaUnitChanged As Boolean
    ''' <summary>
    ''' Stored as Double but reached only through the Integer Population property, so it only ever
    ''' receives whole numbers, and its getter converts back to Integer.
    ''' </summary>
    Private _mdPopulation As Double
    Private _mbPopulationChanged As Boolean
    Private _msAddress As String
    Private _mbAddressChanged As Boolean
    Private _msCity As String
    Private _mbCityChanged As Boolean
    Private _msState As String
    Private _mbStateChanged As Boolean
    Private _msStdCode As String
    Private _mbStdCodeChanged As Boolean
    Private _msPhoneNo As String
    Private _mbPhoneNoChanged As Boolean
    Private _miOrgID As Integer
    Private _mbOrgIDChanged As Boolean
    Private _mbtIsExternal As Byte
    Private _mbIsExternalChanged As Boolean
    ''' <summary>
    ''' _mbtReason and _msRemark have no change flag and are written only into Record$LocationHist,
    ''' never into Record$Location.
    ''' </summary>
    Private _mbtReason As Byte
    Private _msRemark As String
    Private _mbtStatus As Byte
    Private _mbStatusChanged As Boolean
    ''' <summary>
    ''' This class never stamps CreatedOn or ModifiedOn with the current time; whatever the caller
    ''' or a loaded row put here is written back as it stands by every insert and update.
    ''' </summary>
    Private _mdtCreatedOn As Date
    Private _mdtModifiedOn As Date
    ''' <summary>
    ''' InsertLocation writes this as NULL when it is 0, and UpdateLocation_Table leaves it out of
    ''' its SET list, so it can only be set when a row is created.
    ''' </summary>
    Private _miCreatedOfficeId As Integer
    ''' <summary>
    ''' Holds the AddConstituency text, a comma list whose items CreateLocation and UpdateLocation
    ''' each split on "$".
    ''' </summary>
    Private _msConstituencyIDs As String
    Private _msJurisdiction As String
    Private _mbJurisdictionChanged As Boolean
    ''' <summary>
    ''' Set to Nothing at the start of CreateLocation, UpdateLocation and DeleteLocation, and to a
    ''' new VError carrying a code and message when they fail; callers read it after the call
    ''' because those methods do not throw.
    ''' </summary>
    Public VErr As VError
    ''' <summary>
    ''' Written both to Record$Location and to every history row, whether inserted or rewritten.
    ''' </summary>
    Private _msOfficeCode As String
    Private miRateCard As Integer
    Private _mbRateCardChanged As Boolean
    ''' <summary>
    ''' Only filled from a loaded row; no insert or update in this class writes it back.
    ''' </summary>
    Private _miDesignationID As Integer
    Private _miLocatedAt As Integer
    Private _msDDOCode As String
    Private _msBCOCode As String
    Private _msLOCNumber As String
    Private _mbDDOCodeChanged As Boolean
    Private _mbBCOCodeChanged As Boolean
    Private _mbLOCNumberChanged As Boolean
    Private _mbLOcatedAtChanged As Boolean
    ''' <summary>
    ''' A second parent reference kept apart from the base ParentID. GetLocations can filter on it,
    ''' but DeleteLocation's child check looks only at ParentLocationID.
    ''' </summary>
    Private miParentLocationId2 As Integer
    Private _mbParentLocationID2Changed As Boolean


    Public Property OfficeCode() As String
        Get
            OfficeCode = _msOfficeCode
        End Get
        Set(ByVal Value As String)
            _msOfficeCode = Value
        End Set
    End Property

    Public Property RateCard() As Integer
        Get
            RateCard = miRateCard
        End Get
        Set(ByVal Value As Integer)
            ' The change is tracked only for a saved row. Example: with LocationID 0, setting 5
            ' leaves the flag False; with LocationID 12 and a stored 0, setting 5 sets it to True.
            If LocationID > 0 Then
                If miRateCard <> Value Then
                    _mbRateCardChanged = True
                End If
            End If
            miRateCard = Value
        End Set
    End Property

    ''' <summary>
    ''' Get/set LocationID for the object 
    ''' </summary>
    ''' <value>LocationID</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property LocationID() As Integer
        Get
            ' There is no field of its own; it reads the base ID, so anything that sets ID on the
            ' base changes LocationID too.
            LocationID = ID

        End Get
        Set(ByVal Value As Integer)
            ' Setters called after this receives a positive value start tracking changes.
            ' AddData's result in InsertLocation and the row value in Initialise_Location are both
            ' assigned here.
            ID = Value

        End Set
    End Property

    Public Property CreatedOfficeId() As Integer
        Get
            CreatedOfficeId = _miCreatedOfficeId
        End Get
        Set(ByVal Value As Integer)
            _miCreatedOfficeId = Value
        End Set
    End Property

    ''' <summary>
    ''' Get/set LocationHistID for the object 
    ''' </summary>
    ''' <value>LocationHistID</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property LocationHistID() As Integer
        Get
            LocationHistID = _miLocationHistID

        End Get
        Set(ByVal Value As Integer)

            _miLocationHistID = Value

        End Set
    End Property

    ''' <summary>
    ''' Get/set LocationShortName for the object 
    ''' </summary>

    ''' <value>LocationShortName</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property LocationShortName() As String
        Get
            LocationShortName = _msLocationShortName

        End Get
        Set(ByVal Value As String)
            ' Uses VB string comparison, where Nothing and an empty string are equal, so replacing
            ' Nothing with "" does not mark a change.
            If LocationID > 0 Then
                If _msLocationShortName <> Value Then
                    _mbLocationShortNameChanged = True
                End If
            End If
            _msLocationShortName = Value


        End Set
    End Property

    ''' <summary>
    ''' Get/set LocationName for the object 
    ''' </summary>
    ''' <value>LocationName</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property LocationName() As String
        Get
            LocationName = _msLocationName

        End Get
        Set(ByVal Value As String)
            If LocationID > 0 Then
                If _msLocationName <> Value Then
                    _mbLocationNameChanged = True
                End If
            End If
            _msLocationName = Value

        End Set
    End Property

    Public Property Jurisdiction() As String
        Get
            Jurisdiction = _msJurisdiction

        End Get
        Set(ByVal Value As String)
            ' Unlike the other tracked setters, this one sets its flag on any assignment to a
            ' saved row, even one with the same value. Initialise_Location assigns Jurisdiction
            ' after LocationID, so loading a row with a positive LocationID leaves this flag set,
            ' and the next UpdateLocation call rewrites that row.
            If LocationID > 0 Then
                _mbJurisdictionChanged = True
            End If
            _msJurisdiction = Value

        End Set
    End Property

    ''' <summary>
    ''' Get/set LocationType for the object 
    ''' </summary>
    ''' <value>LocationType</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property LocationType() As Integer
        Get
            LocationType = _mbtLocationType


        End Get
        Set(ByVal Value As Integer)

            If LocationID > 0 Then
                If _mbtLocationType <> Value Then
                    _mbLocationTypeChanged = True
                End If
            End If
            _mbtLocationType = Value


        End Set
    End Property


    ''' <summary>
    ''' Get/set GroupType for the object  
    ''' </summary>
    ''' <value>GroupType</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property GroupType() As Byte
        Get
            GroupType = _mbtGroupType

        End Get
        Set(ByVal Value As Byte)

            If LocationID > 0 Then
                If _mbtGroupType <> Value Then
                    _mbGroupTypeChanged = True
                End If
            End If
            _mbtGroupType = Value


        End Set
    End Property


    ''' <summary>
    ''' Get/set LocationMappingID for the object 
    ''' </summary>
    ''' <value>LocationMappingID</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property LocationMappingID() As Integer
        Get
            LocationMappingID = _miLocMapID

        End Get
        Set(ByVal Value As Integer)

            ' A LocationMappingID of 0 is written as NULL to LocMapID by every insert and update,
            ' and a NULL read back becomes 0, so 0 stands for no mapping.
            If LocationID > 0 Then
                If _miLocMapID <> Value Then
                    _mbLocMapIDchanged = True
                End If
            End If
            _miLocMapID = Value

        End Set
    End Property
    ''' <summary>
    ''' Get/set ParentLocationID for the object 
    ''' </summary>
    ''' <value> Parent LocationID </value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property ParentLocationID() As Integer
        Get
            ' Delegates to the base ParentID, which is written to Record$Location and to every
            ' history row.
            ParentLocationID = ParentID
        End Get
        Set(ByVal Value As Integer)

            If LocationID > 0 Then
                ' Compares with the base ParentID before it is overwritten, so the flag is set
                ' only when the parent actually changes.
                If ParentID <> Value Then
                    _mbParentLocationIDChanged = True
                End If
            End If

            ParentID = Value
        End Set

    End Property

    ''' <summary>
    ''' Get/set FormationDate for the object 
    ''' </summary>
    ''' <value>FormationDate</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property FormationDate() As Date
        Get
            FormationDate = _mdtFormationDate

        End Get
        Set(ByVal Value As Date)

            If LocationID > 0 Then
                If _mdtFormationDate <> Value Then
                    _mbFormationDateChanged = True
                End If
            End If

            _mdtFormationDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Get/set FormationOrderDate for the object 
    ''' </summary>
    ''' <value>FormationOrderDate</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property FormationOrderDate() As Date
        Get
            FormationOrderDate = _mdtFormationOrderDate
        End Get
        Set(ByVal Value As Date)
            If LocationID > 0 Then
                If _mdtFormationOrderDate <> Value Then
                    _mbFormationOrderDateChanged = True
                End If
            End If
            _mdtFormationOrderDate = Value

        End Set
    End Property

    ''' <summary>
    ''' Get/set FormationOrderRef for the object 
    ''' </summary>
    ''' <value>FormationOrderRef</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property FormationOrderRef() As String
        Get
            FormationOrderRef = _msFormationOrderRef

        End Get
        Set(ByVal Value As String)
            If LocationID > 0 Then
                If _msFormationOrderRef <> Value Then
                    _mbFormationOrderRefChanged = True
                End If
            End If

            _msFormationOrderRef = Value
        End Set
    End Property

    ''' <summary>
    ''' Get/set ContactClassID for the object 
    ''' </summary>
    ''' <value>ContactClassID</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property ContactClassID() As Byte
        Get
            ContactClassID = _mbtContactClsID

        End Get
        Set(ByVal Value As Byte)
            If LocationID > 0 Then
                If _mbtContactClsID <> Value Then
                    _mbContactClsIDChanged = True
                End If
            End If
            _mbtContactClsID = Value

        End Set
    End Property

    ''' <summary>
    ''' Get/set ContactID for the object  
    ''' </summary>
    ''' <value>ContactID</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property ContactID() As Integer
        Get
            ContactID = _miContactID

        End Get
        Set(ByVal Value As Integer)

            If LocationID > 0 Then
                If _miContactID <> Value Then
                    _mbContactIDChanged = True
                End If
            End If

            _miContactID = Value

        End Set
    End Property

    ''' <summary>
    ''' Get/set CityClass for the object  
    ''' </summary>
    ''' <value>CityClass</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property CityClass() As Byte
        Get
            CityClass = _mbtCityClass
        End Get
        Set(ByVal Value As Byte)
            If LocationID > 0 Then
                If _mbtCityClass <> Value Then
                    _mbCityClassChanged = True
                End If
            End If
            _mbtCityClass = Value

        End Set
    End Property


    ''' <summary>
    ''' Get/set Area for the object  
    ''' </summary>
    ''' <value>Area</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property Area() As Decimal
        Get
            Area = _mdArea

        End Get
        Set(ByVal Value As Decimal)

            If LocationID > 0 Then
                If _mdArea <> Value Then
                    _mbAreaChanged = True
                End If
            End If

            _mdArea = Value


        End Set
    End Property

    ''' <summary>
    ''' Get/set AreaUnit for the object 
    ''' </summary>
    ''' <value>AreaUnit</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property AreaUnit() As Integer
        Get
            AreaUnit = _miAreaUnit

        End Get
        Set(ByVal Value As Integer)

            If LocationID > 0 Then
                If _miAreaUnit <> Value Then
                    _mbAreaUnitChanged = True


                End If
            End If

            _miAreaUnit = Value

        End Set
    End Property

    ''' <summary>
    ''' Get/set Population for the object 
    ''' </summary>
    ''' <value>Population</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property Population() As Integer
        Get
            Population = _mdPopulation

        End Get
        Set(ByVal Value As Integer)

            ' Compares the stored Double with the new Integer. Because the field only receives
            ' Integers through this setter, equal values compare exactly.
            If LocationID > 0 Then
                If _mdPopulation <> Value Then
                    _mbPopulationChanged = True
                End If
            End If

            _mdPopulation = Value

        End Set
    End Property

    ''' <summary>
    ''' Get/set Address for the object 
    ''' </summary>
    ''' <value>Address</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property Address() As String
        Get
            Address = _msAddress

        End Get
        Set(ByVal Value As String)

            If LocationID > 0 Then
                If _msAddress <> Value Then
                    _mbAddressChanged = True
                End If
            End If

            _msAddress = Value

        End Set
    End Property

    ''' <summary>
    ''' Get/set City for the object  
    ''' </summary>
    ''' <value>City</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property City() As String
        Get
            City = _msCity

        End Get
        Set(ByVal Value As String)
            If LocationID > 0 Then
                If _msCity <> Value Then
                    _mbCityChanged = True
                End If
            End If
            _msCity = Value

        End Set
    End Property


    ''' <summary>
    ''' Get/set State for the object  
    ''' </summary>
    ''' <value>State</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property State() As String
        Get
            State = _msState
        End Get
        Set(ByVal Value As String)

            If LocationID > 0 Then
                If _msState <> Value Then
                    _mbStateChanged = True
                End If
            End If

            _msState = Value
        End Set
    End Property


    ''' <summary>
    ''' Get/set StdCode for the object  
    ''' </summary>
    ''' <value>StdCode</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property StdCode() As String
        Get
            StdCode = _msStdCode

        End Get
        Set(ByVal Value As String)
            If LocationID > 0 Then
                If _msStdCode <> Value Then
                    _mbStdCodeChanged = True
                End If
            End If

            _msStdCode = Value
        End Set
    End Property

    ''' <summary>
    ''' Get/set PhoneNo for the object 
    ''' </summary>
    ''' <value>PhoneNo</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property PhoneNo() As String
        Get
            PhoneNo = _msPhoneNo

        End Get
        Set(ByVal Value As String)

            If LocationID > 0 Then
                If _msPhoneNo <> Value Then
                    _mbPhoneNoChanged = True
                End If
            End If

            _msPhoneNo = Value

        End Set
    End Property

    ''' <summary>
    ''' Get/set OrgID for the object 
    ''' </summary>
    ''' <value>OrgID</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property OrgID() As Integer
        Get
            OrgID = _miOrgID

        End Get
        Set(ByVal Value As Integer)
            If LocationID > 0 Then
                If _miOrgID <> Value Then
                    _mbOrgIDChanged = True
                End If
            End If
            _miOrgID = Value


        End Set
    End Property

    ''' <summary>
    ''' Get/set IsExternal for the object 
    ''' </summary>
    ''' <value>IsExternal</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property IsExternal() As Byte
        Get
            IsExternal = _mbtIsExternal

        End Get
        Set(ByVal Value As Byte)
            If LocationID > 0 Then
                If _mbtIsExternal <> Value Then
                    _mbIsExternalChanged = True
                End If
            End If
            _mbtIsExternal = Value
        End Set
    End Property


    ''' <summary>
    ''' Get/set Reason for the object 
    ''' </summary>
    ''' <value>Reason</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property Reason() As Byte
        Get
            Reason = _mbtReason
        End Get
        Set(ByVal Value As Byte)
            _mbtReason = Value


        End Set
    End Property

    ''' <summary>
    ''' Get/set Remark for the object 
    ''' </summary>
    ''' <value>Remark</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property Remark() As String
        Get
            Remark = _msRemark

        End Get
        Set(ByVal Value As String)
            _msRemark = Value

        End Set
    End Property

    ''' <summary>
    ''' Get/set Status for the object 
    ''' </summary>
    ''' <value>Status</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property Status() As Byte
        Get
            Status = _mbtStatus

        End Get
        Set(ByVal Value As Byte)

            ' A changed Status on a saved row counts as a property change. Example: a loaded row
            ' with Status 1 set to 4 (ACTUAL_UPDATE) makes UpdateLocation rewrite both the row and
            ' its newest history entry.
            If LocationID > 0 Then
                If _mbtStatus <> Value Then
                    _mbStatusChanged = True
                End If

            End If

            _mbtStatus = Value

        End Set
    End Property

    ''' <summary>
    ''' Get/set AddConstituency(ConstituencyType-ConstituencyID) for the object 
    ''' </summary>
    ''' <value>AddConstituency</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property AddConstituency() As String
        Get
            AddConstituency = _msConstituencyIDs

        End Get
        Set(ByVal Value As String)
            ' Example: "12$3,14$1" makes two OfficeConstituencyMapping rows, ConstituencyID 12
            ' with type 3 and ConstituencyID 14 with type 1. An item without "$" makes the whole
            ' save fail.
            _msConstituencyIDs = Value
        End Set
    End Property


    ''' <summary>
    ''' Get/set CreatedOn for the object 
    ''' </summary>
    ''' <value>CreatedOn</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property CreatedOn() As Date
        Get
            CreatedOn = _mdtCreatedOn
        End Get
        Set(ByVal Value As Date)
            _mdtCreatedOn = Value
        End Set
    End Property


    ''' <summary>
    ''' Get/set ModifiedOn for the object 
    ''' </summary>
    ''' <value>ModifiedOn</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Property ModifiedOn() As Date
        Get
            ModifiedOn = _mdtModifiedOn
        End Get
        Set(ByVal Value As Date)
            _mdtModifiedOn = Value
        End Set
    End Property

    Public Property DesignationID() As Integer
        Get
            DesignationID = _miDesignationID
        End Get
        Set(ByVal Value As Integer)
            _miDesignationID = Value
        End Set
    End Property
    Public Property DDOCode() As String
        Get
            DDOCode = _msDDOCode
        End Get
        Set(ByVal Value As String)
            If LocationID > 0 Then
                If _msDDOCode <> Value Then
                    _mbDDOCodeChanged = True
                End If
            End If
            _msDDOCode = Value
        End Set
    End Property
    Public Property BCOCode() As String
        Get
            BCOCode = _msBCOCode
        End Get
        Set(ByVal Value As String)
            If LocationID > 0 Then
                If _msBCOCode <> Value Then
                    _mbBCOCodeChanged = True
                End If
            End If
            _msBCOCode = Value
        End Set
    End Property
    Public Property LOCNumber() As String
        Get
            LOCNumber = _msLOCNumber
        End Get
        Set(ByVal Value As String)
            If LocationID > 0 Then
                If _msLOCNumber <> Value Then
                    _mbLOCNumberChanged = True
                End If
            End If
            _msLOCNumber = Value
        End Set
    End Property
    Public Property LocatedAt() As Integer
        Get
            LocatedAt = _miLocatedAt
        End Get
        Set(ByVal Value As Integer)
            If LocationID > 0 Then
                If _miLocatedAt <> Value Then
                    _mbLOcatedAtChanged = True
                End If
            End If
            _miLocatedAt = Value
        End Set
    End Property
    Public Property ParentLocationId2() As Integer
        Get
            ParentLocationId2 = miParentLocationId2
        End Get
        Set(ByVal Value As Integer)
            If LocationID > 0 Then
                If miParentLocationId2 <> Value Then
                    _mbParentLocationID2Changed = True
                End If
            End If
            miParentLocationId2 = Value
        End Set
    End Property

    Public Sub New()
        ' Set for every instance when it is built, before any other member runs; what Children
        ' selects is decided inside clsLocation.
        MyBase.ParentFlag = clsLocation.enParentFlag.Children
    End Sub

#Region "Create Location"
    ''' <summary>
    ''' Delegates to the base check on Record$location; a failed check is raised.
    ''' </summary>
    Public Function ChkCyclicRef(ByVal piID As Integer, ByVal piNewParentId As Integer) As Boolean
        Try
            Return MyBase.ChkCyclicRef("Record$location", piID, piNewParentId)


        Catch Ex As Exception
            ' Err.Raise rethrows with the caught Description as the new message, so callers that
            ' match on Ex.Message still see the original text. The original stack trace does not
            ' travel with it.
            Err.Raise(Err.Number, Err.Source, Err.Description)

        End Try
    End Function
    ''' <summary>
    ''' Runs the duplicate checks, the location insert, the first history row and the
    ''' constituency mappings in one transaction. It never throws: any failure rolls back and
    ''' sets VErr with a code, which is 5 for a duplicate name, 6 for a duplicate short name, 2
    ''' or 3 for the named foreign keys and 1 otherwise. VErr is cleared at the start, so it is
    ''' Nothing after a success.
    ''' </summary>
    Public Sub CreateLocation()
        Dim liRetValue As Boolean
        VErr = Nothing
        Try
            ' The Boolean from BeginTransaction is passed unchanged to CommitTransaction or
            ' RollBackTransaction; its meaning is set by those helpers.
            liRetValue = BeginTransaction()
            'Check for duplication of LocationName 
            If DuplicateName(LocationName) Then Throw New Exception("ERROR_DUPLICATE_LOCATIONNAME")
            'Check for duplication of LocationShortName
            If DuplicateShortName(LocationShortName) Then Throw New Exception("ERROR_DUPLICATE_LOCATIONSHORTNAME")


            ' Runs after both duplicate checks. On a new object those checks see LocationID 0 and
            ' compare against every row of the same type and group. InsertLocation assigns the new
            ' LocationID that the history row and constituency rows below depend on, so these
            ' calls must keep this order.
            InsertLocation()
            InsertLocationHistory()

            ' An empty or unset AddConstituency (VB treats Nothing as "") skips the mapping step
            ' entirely.
            If AddConstituency <> "" Then
                Dim laConstituency() As String
                Dim laConstituency1() As String
                ' The text is split on "," and then each item on "$": "12$3" gives ConstituencyID
                ' 12 and ConstituencyType 3. An item with no "$" has no second element, so the
                ' index fails and the whole create rolls back with the unknown error code.
                laConstituency = Split(AddConstituency, ",")
                Dim piCtr As Integer
                For piCtr = 0 To laConstituency.Length - 1
                    laConstituency1 = Split(laConstituency(piCtr), "$")
                    InsertOfficeConstituencyMapping(laConstituency1(0), laConstituency1(1))
                Next
            End If


            ' Reached only when every insert above succeeded; any exception jumps to the Catch,
            ' which rolls all of them back together.
            CommitTransaction(liRetValue)
        Catch Ex As Exception
            'Log it
            ErrorLog(Today, "Location", "VRecordLocation", "Create RecordConstituecny", Ex.Message)
            Dim lsMessage As String
            Dim llErrorCode As Long
            RollBackTransaction(liRetValue)

            VErr = New VError
            ' Ex.Message is matched exactly against the texts thrown above and the foreign key
            ' names carried up from the database calls; a message with any extra text falls to
            ' Case Else.
            Select Case Ex.Message
                Case "FK_Record$Location_Record$Location"
                    llErrorCode = ERROR_NO_SUCH_LOCATION_EXIST
                Case "FK_Record$Location_Record$LocationMapping"
                    llErrorCode = ERROR_NO_SUCH_LOCATION_EXIST
                Case "FK_Record$Location_Organisation"
                    llErrorCode = ERROR_NO_SUCH_ORGANISATION
                Case "ERROR_DUPLICATE_LOCATIONNAME"
                    llErrorCode = ERROR_DUPLICATE_NAME
                Case "ERROR_DUPLICATE_LOCATIONSHORTNAME"
                    llErrorCode = ERROR_DUPLICATE_SHORTNAME
                Case Else
                    llErrorCode = ERROR_UNKNOWN
            End Select

            ' GetErrorMessage turns the chosen code into the text stored alongside it in VErr.
            lsMessage = GetErrorMessage(llErrorCode)
            VErr.SetErrorMsg(llErrorCode, lsMessage)
        End Try
    End Sub

    ''' <summary>
    ''' Inserting  a new record into the data table Record$Location
    ''' </summary>		 
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Sub InsertLocation()
        Dim lsSQL As String


        Try
            'Inserting into Record$Location
            lsSQL = "INSERT INTO Record$Location ( CreatedOfficeId, " _
        & "LocationShortName,LocationName,LocationType, " _
        & " GroupType,LocMapID,ParentLocationID,FormationDate, FormationOrderRef,FormationOrderDate, ContactClsID, ContactID,CityClass,Area,AreaUnit,Population,Address, City,State,StdCode,PhoneNo,OrgID,Status,isExternal,CreatedOn, ModifiedOn,Jurisdiction, " _
        & " OfficeCode,RateCard,DDOCode,BCOCode,LOCNumber,LocatedAt, ParentLocationId2) VALUES (" & IIf(CreatedOfficeId = 0, "NULL", CreatedOfficeId) & " , " & GetQuote(LocationShortName) & ", " & GetQuote(LocationName) & ", " & LocationType & "," & GroupType & ", " & IIf(LocationMappingID = 0, "NULL", LocationMappingID) & " , " & ParentLocationID & "," & GetQuote(FormationDate) & ", " & GetQuote(FormationOrderRef) & "," & GetQuote(FormationOrderDate) & ", " & ContactClassID & ", " & ContactID & ", " & CityClass & ", " & Area & ", " & AreaUnit & ", " & Population & ", " & GetQuote(Address) & "," & GetQuote(City) & ", " & GetQuote(State) & ", " & GetQuote(StdCode) & "," & GetQuote(PhoneNo) & ", " & OrgID & "," & Status & ", " & IsExternal & "," & GetQuote(CreatedOn) & ", " & GetQuote(ModifiedOn) & "," & GetQuote(Jurisdiction) & "," & GetQuote(OfficeCode) & "," & RateCard & "," & GetQuote(DDOCode) & "," & GetQuote(BCOCode) & "," & GetQuote(LOCNumber) & "," & LocatedAt & "," & ParentLocationId2 & ")"

            ' AddData returns the new row's ID. Storing it in LocationID, which is the base ID,
            ' before the next two calls lets SaveData and the base insert work on the new row, and
            ' from here on the setters track changes.
            LocationID = AddData(lsSQL, "Record$Location")

            ' Runs the statement that the base SaveData builds for Record$Location; after it, the
            ' base class adds its own record for the same ID.
            UpdateData(SaveData("Record$Location"))
            MyBase.InsertLocation()


        Catch Ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Sub


    ''' <summary>
    ''' Inserting a new record into the data table Record$LocationHist
    ''' </summary>		 
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Private Sub InsertLocationHistory()
        Dim lsSQL As String
        Try

            ' Writes only part of the location: type, group, contact, area and code columns stay
            ' in Record$Location alone, while Reason and Remark appear only here. LocationID must
            ' already hold the saved row's ID.
            lsSQL = "INSERT INTO Record$LocationHist(LocationID, " _
        & "LocationName,LocMapID,ParentLocationID, " _
        & " FormationDate,FormationOrderRef,FormationOrderDate,CityClass, Address,StdCode, PhoneNo, Reason,Remarks,Status,OfficeCode) VALUES (" & LocationID & "  , " & GetQuote(LocationName) & ", " & IIf(LocationMappingID = 0, "NULL", LocationMappingID) & ", " & ParentLocationID & "," & GetQuote(FormationDate) & ", " & GetQuote(FormationOrderRef) & "," & GetQuote(FormationOrderDate) & ", " & CityClass & ", " & GetQuote(Address) & ", " & GetQuote(StdCode) & ", " & GetQuote(PhoneNo) & ", " & Reason & ", " & GetQuote(Remark) & ", " & Status & "," & GetQuote(OfficeCode) & ")"

            AddData(lsSQL, "Record$LocationHist")
        Catch Ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' Inserting a new record into the data table OfficeConstituencyMapping
    ''' </summary>		 
    ''' <remarks></remarks>
    Private Sub InsertOfficeConstituencyMapping(ByVal plConstituencyID As String, ByVal plConstituencyType As String)
        Dim lsSQL As String
        Try
            ' Both parts are kept as text with apostrophes doubled. OfficeID is the current
            ' LocationID, so this only makes sense after InsertLocation or on a loaded row.
            lsSQL = "INSERT INTO OfficeConstituencyMapping (" _
            & "OfficeID, ConstituencyID,ConstituencyType) VALUES (" _
            & LocationID & "  ,' " & Replace(plConstituencyID, "'", "''") & "', '" & Replace(plConstituencyType, "'", "''") & "')"
            AddData(lsSQL, "OfficeConstituencyMapping")
        Catch Ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Updates the record of the data table Record$Location
    ''' </summary>		 
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>

#Region "Update Location"
    ''' <summary>
    ''' Wraps the update steps in one transaction. Failures roll back and set VErr from the message,
    ''' as in CreateLocation, but nothing is written to the error log here.
    ''' </summary>
    Public Sub UpdateLocation()
        Dim lsMessage As String
        Dim llErrorCode As Long
        Dim lsConstituencyIds() As String
        Dim lsConstituencyIds1() As String
        Dim lbRetValue As Boolean
        VErr = Nothing
        Try
            lbRetValue = BeginTransaction()
            ' With no tracked edit, neither the location row nor its history is touched, but the
            ' constituency step below still runs.
            If PropertyChanged() Then
                UpdateLocation_Table()
                ' Example: Status 4 (ACTUAL_UPDATE) overwrites the newest history row, while
                ' Status 2 appends a new one, so each ordinary update leaves its own history
                ' entry.
                If Status = STATUS_TYPE.ACTUAL_UPDATE Then
                    UpdateLocationHistory()
                Else
                    InsertLocationHistory()
                End If
            End If

            If AddConstituency <> "" Then
                ' All mappings for this office are deleted before the list is inserted again, so
                ' the list replaces the old set. An empty AddConstituency skips this block and
                ' keeps the existing rows rather than clearing them.
                DeleteOfficeConstituencyMapping()
                lsConstituencyIds = Split(AddConstituency, ",")
                Dim piCtr As Integer
                For piCtr = 0 To lsConstituencyIds.Length - 1
                    lsConstituencyIds1 = Split(lsConstituencyIds(piCtr), "$")
                    InsertOfficeConstituencyMapping(lsConstituencyIds1(0), lsConstituencyIds1(1))
                Next
            End If


            ' Commits the table, history and mapping changes together; any failure above undoes
            ' all of them.
            CommitTransaction(lbRetValue)
        Catch Ex As Exception
            RollBackTransaction(lbRetValue)
            VErr = New VError
            Select Case Ex.Message
                Case "FK_Record$Location_Record$Location"
                    llErrorCode = ERROR_NO_SUCH_LOCATION_EXIST
                    lsMessage = GetErrorMessage(llErrorCode)
                ' These two names select no code, so llErrorCode keeps its default 0 and
                ' GetErrorMessage is asked for code 0.
                Case "FK_Department_Record$Location_Modified", "FK_Department_Record$Location_Created"
                Case "ERROR_DUPLICATE_LOCATIONNAME"
                    llErrorCode = ERROR_DUPLICATE_NAME
                Case "ERROR_DUPLICATE_LOCATIONSHORTNAME"
                    llErrorCode = ERROR_DUPLICATE_SHORTNAME
                Case Else
                    llErrorCode = ERROR_UNKNOWN
            End Select
            lsMessage = GetErrorMessage(llErrorCode)
            VErr.SetErrorMsg(llErrorCode, lsMessage)
        End Try
    End Sub


    ''' <summary>
    ''' Updates the Table Record$Location
    ''' </summary>		 
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>

    Private Sub UpdateLocation_Table()
        Dim lSql As String
        Try
            ' Every column is written from the current properties, not only the flagged ones; the
            ' flags decide only whether this runs at all. CreatedOfficeId and DesignationID are
            ' not in the SET list. The trailing semicolon lets the SaveData text run in the same
            ' batch.
            lSql = "UPDATE Record$Location  SET " & _
            "LocationShortName = " & GetQuote(LocationShortName) & " , " & _
            "LocationName = " & GetQuote(LocationName) & " , " & _
            "LocationType = " & LocationType & " , " & _
            "GroupType = " & GroupType & " , " & _
            "LocMapID = " & IIf(LocationMappingID = 0, "NULL", LocationMappingID) & " , " & _
            "ParentLocationID = " & ParentLocationID & " , " & _
            " FormationDate = " & GetQuote(FormationDate) & " , " & _
            "FormationOrderRef = " & GetQuote(FormationOrderRef) & " , " & _
            "FormationOrderDate = " & GetQuote(FormationOrderDate) & " , " & _
            "ContactClsID = " & ContactClassID & " , " & _
            "ContactID = " & ContactID & " , " & _
            "CityClass= " & CityClass & " , " & _
            "Area = " & Area & " , " & _
            "AreaUnit = " & AreaUnit & " , " & _
            "Population = " & Population & " , " & _
            "Address = " & GetQuote(Address) & " , " & _
            "City = " & GetQuote(City) & " , " & _
            "State = " & GetQuote(State) & " , " & _
            "StdCode = " & GetQuote(StdCode) & " , " & _
            "PhoneNo = " & GetQuote(PhoneNo) & " , " & _
            "OrgID = " & OrgID & " , " & _
            "Status = " & Status & " , " & _
            "isExternal = " & IsExternal & " , " & _
            "CreatedOn = " & GetQuote(CreatedOn) & " , " & _
            "ModifiedOn = " & GetQuote(ModifiedOn) & " , " & _
            "Jurisdiction = " & GetQuote(Jurisdiction) & ", " & _
            "OfficeCode = " & GetQuote(OfficeCode) & ", " & _
            "RateCard = " & RateCard & " , " & _
            "DDOCode=" & GetQuote(DDOCode) & " , " & _
            "BCOCode=" & GetQuote(BCOCode) & " , " & _
            "LOCNumber=" & GetQuote(LOCNumber) & " , " & _
            "LocatedAt=" & LocatedAt & " , " & _
            "ParentLocationId2=" & ParentLocationId2 & " " & _
            "WHERE LocationID = " & LocationID & ";"

            Dim lsBuildSql As String
            ' The base SaveData text is appended to the UPDATE, and both go to the database in a
            ' single UpdateData call.
            lsBuildSql = lSql & SaveData("Record$Location")
            UpdateData(lsBuildSql)

            ' The base insert runs after an update as well, just as it does after a create.
            MyBase.InsertLocation()
        Catch Ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' Updates the Table Record$LocationHist
    ''' </summary>		 
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>

    Private Sub UpdateLocationHistory()
        Dim liID As Object
        Dim lsSQL As String
        Try
            ' Picks the history row with the highest ID for this location; the UPDATE below
            ' changes only that row and leaves older entries as they were.
            lsSQL = " SELECT MAX(ID) FROM Record$LocationHist" & _
            " WHERE LocationID = " & LocationID & " "
            liID = GetValue(lsSQL)

            'UPDATE
            lsSQL = "UPDATE Record$LocationHist " _
            & "SET LocationName = " & GetQuote(LocationName) & " , " _
            & "LocMapID = " & IIf(LocationMappingID = 0, "NULL", LocationMappingID) _
            & " , ParentLocationID = " & ParentLocationID _
            & ",  FormationDate = " & GetQuote(FormationDate) _
            & " , FormationOrderRef = " & GetQuote(FormationOrderRef) _
            & " , FormationOrderDate = " & GetQuote(FormationOrderDate) _
            & " ,  CityClass = " & CityClass _
            & " ,  Address = " & GetQuote(Address) _
            & " , StdCode = " & GetQuote(StdCode) _
            & " , PhoneNo = " & GetQuote(PhoneNo) _
            & " , Reason = " & GetQuote(Reason) _
            & " , Remarks = " & GetQuote(Remark) _
            & " , Status = " & Status _
            & " , OfficeCode = " & GetQuote(OfficeCode) _
            & " WHERE LocationID= " & LocationID _
            & " AND   ID = " & liID & " "

            UpdateData(lsSQL)
        Catch Ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try

    End Sub
    ''' <summary>
    ''' Deletes the record of the data table OfficeConstituencyMapping 
    ''' </summary>		 
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Private Sub DeleteOfficeConstituencyMapping()
        'Deletes Record from OfficeConstituencyMappingTable
        Dim lSql As String
        Try
            'DELETE 
            lSql = "DELETE FROM OfficeConstituencyMapping " _
            & "WHERE OfficeID = " & LocationID & ""
            ' Removes every mapping whose OfficeID is this location. UpdateLocation calls it
            ' inside its transaction, just before inserting the new list.
            DeleteData(lSql)
        Catch Ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Checks if property is changed and returns a boolean value
    ''' </summary>		 
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>

    Private Function PropertyChanged() As Boolean
        Try
            ' The CityClass flag is declared as Integer, so True stored into it becomes -1;
            ' that is why it alone is compared with -1 while every other flag is Boolean. No
            ' flag is ever reset in this class, so once any tracked setter has flagged a
            ' change this stays True for the life of the object. OfficeCode,
            ' Reason, Remark and AddConstituency are not part of this test, so changing only
            ' those neither rewrites Record$Location nor touches history.
            PropertyChanged = (_mbLocationShortNameChanged _
            Or _mbLocationNameChanged _
            Or _mbLocationTypeChanged _
            Or _mbGroupTypeChanged _
            Or _mbLocMapIDchanged _
            Or _mbParentLocationIDChanged _
            Or _mbFormationDateChanged _
            Or _mbFormationOrderRefChanged _
            Or _mbFormationOrderDateChanged _
            Or _mbContactClsIDChanged _
            Or _mbContactIDChanged _
            Or _mbCityClassChanged = -1 _
            Or _mbAreaChanged _
            Or _mbAreaUnitChanged _
            Or _mbPopulationChanged _
            Or _mbAddressChanged _
            Or _mbCityChanged _
            Or _mbStateChanged _
            Or _mbStdCodeChanged _
            Or _mbPhoneNoChanged _
            Or _mbOrgIDChanged _
            Or _mbIsExternalChanged _
            Or _mbStatusChanged _
            Or _mbRateCardChanged _
            Or _mbDDOCodeChanged _
            Or _mbBCOCodeChanged _
            Or _mbLOCNumberChanged _
            Or _mbLOcatedAtChanged _
            Or _mbJurisdictionChanged _
            Or _mbParentLocationID2Changed)
        Catch ex As Exception

        End Try
    End Function
#End Region


    ''' <summary>
    ''' Deletes the location from the data table Record$Location
    ''' </summary>		 
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
#Region "Delete Location"
    ''' <summary>
    ''' Refuses when any location names this one as its parent, or a person's post or a
    ''' department head refers to it. Otherwise it deletes the
    ''' history, the location row and the base record in one transaction. A failure rolls back
    ''' all three and is reported through VErr, with each named foreign key mapped to its code
    ''' and any other message giving 1.
    ''' </summary>
    Public Sub DeleteLocation()
        Dim lsMessage As String
        Dim llErrorCode As Long
        Dim lbRetValue As Boolean
        Dim liChildID As Integer

        VErr = Nothing
        Try
            lbRetValue = BeginTransaction()

            Dim lsSQL As String

            ' Only a direct child through ParentLocationID blocks the delete; a row naming this
            ' location in ParentLocationId2 is not checked here.
            lsSQL = " SELECT LocationID FROM Record$Location" _
            & " WHERE ParentLocationID = " & LocationID & " "
            ' GetValue yields the first matching ID. If it returns Nothing, CType gives 0, so a
            ' location with no child leaves liChildID at 0 and the delete goes on.
            liChildID = CType(GetValue(lsSQL), Integer)

            If liChildID > 0 Then
                ' The raised message is the exact text the Catch maps to
                ' ERROR_REFERENCE_WITH_EXISTING_LOCATION; the number 38 plays no part in that
                ' mapping.
                Err.Raise(38, , "FK_Record$Location_Record$Location")
            End If
            ' Each call throws "Reffered With Employee" or "Reffered With Department Head" when a
            ' row points at this location, so a person or department head blocks the delete before
            ' anything is removed.
            IsRefferedWith("Person", "PostID")
            IsRefferedWith("Department", "DeptHeadID")

            ' History rows go first, then the location row, then the base record; all three share
            ' the transaction opened above.
            DeleteLocationHistory()
            DeleteLocation_Table()
            MyBase.DeleteLocation()
            CommitTransaction(lbRetValue)
        Catch Ex As Exception
            RollBackTransaction(lbRetValue)
            VErr = New VError
            ' Most cases are foreign key names carried up from the delete statements when another
            ' table still refers to the location; the last two texts come from IsRefferedWith.
            Select Case Ex.Message
                Case "FK_Record$Location_Record$Location"
                    llErrorCode = ERROR_REFERENCE_WITH_EXISTING_LOCATION
                Case "FK_Department_Record$Location_Created"
                    llErrorCode = ERROR_REFERENCE_WITH_EXISTING_DEPARTMENT
                Case "FK_Department_Record$Location_Modified"
                    llErrorCode = ERROR_REFERENCE_WITH_EXISTING_DEPARTMENT
                Case "FK_Person_Record$Location"
                    llErrorCode = ERROR_REFERENCE_WITH_EXISTING_PERSON
                Case "FK_Record$DepartmentExam_Record$Location_Created"
                    llErrorCode = ERROR_REFERENCE_WITH_DEPARTMENTEXAM
                Case "FK_Record$DepartmentExam_Record$Location_Modified"
                    llErrorCode = ERROR_REFERENCE_WITH_DEPARTMENTEXAM
                Case "FK_Record$GIS_Record$Location_Created"
                    llErrorCode = ERROR_REFERENCE_WITH_GIS
                Case "FK_Record$GIS_Record$Location_Modified"
                    llErrorCode = ERROR_REFERENCE_WITH_GIS
                Case "FK_Record$GPFSeries_Record$Location"
                    llErrorCode = ERROR_REFERENCE_WITH_GPFSeries
                Case "FK_Record$GPFSeries_Record$Location_Modified"
                    llErrorCode = ERROR_REFERENCE_WITH_GPFSeries
                Case "FK_Record$Holiday_Record$Location"
                    llErrorCode = ERROR_REFERENCE_WITH_HOLIDAY
                Case "FK_Record$Holiday_Record$Location_Created"
                    llErrorCode = ERROR_REFERENCE_WITH_HOLIDAY
                Case "FK_Record$PayCommission_Record$Location_Created"
                    llErrorCode = ERROR_REFERENCE_WITH_PAYCOMMISSION
                Case "FK_Record$PayCommission_Record$Location_Modified"
                    llErrorCode = ERROR_REFERENCE_WITH_PAYCOMMISSION
                Case "FK_Record$Qualification_Record$Location_Created"
                    llErrorCode = ERROR_REFERENCE_WITH_QUALIFICATION
                Case "FK_Record$Qualification_Record$Location_Modified"
                    llErrorCode = ERROR_REFERENCE_WITH_QUALIFICATION
                Case "FK_Record$Religion_Record$Location_Created"
                    llErrorCode = ERROR_REFERENCE_WITH_RELIGION
                Case "FK_Record$Religion_Record$Location_Modified"
                    llErrorCode = ERROR_REFERENCE_WITH_RELIGION
                Case "FK_Record$Scale_Record$Location_Created"
                    llErrorCode = ERROR_REFERENCE_WITH_SCALE
                Case "FK_Record$Scale_Record$Location_Modified"
                    llErrorCode = ERROR_REFERENCE_WITH_SCALE
                Case "FK_Deputation_Record$Location_Department"
                    llErrorCode = ERROR_REFERENCE_WITH_DEPUTATION
                Case "FK_Record$Budget_BudgetTypes_Record$Location"
                    llErrorCode = ERROR_REFERENCE_WITH_BUDGETTYPE
                Case "Reffered With Employee"
                    llErrorCode = ERROR_REFFERED_WITH_EMPLOYEE
                Case "Reffered With Department Head"
                    llErrorCode = ERROR_REFFERED_WITH_DEPARTMENTHEAD
                Case Else
                    llErrorCode = ERROR_UNKNOWN
            End Select

            lsMessage = GetErrorMessage(llErrorCode)
            VErr.SetErrorMsg(llErrorCode, lsMessage)

        End Try
    End Sub

    ''' <summary>
    ''' Deletes the location data from the  data table Record$Location
    ''' </summary>		 
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Private Sub DeleteLocation_Table()

        'Deletes record from Record$Location table
        Dim lSQL As String
        Try

            lSQL = "DELETE FROM Record$Location " _
            & " WHERE LocationID = " & LocationID & " "
            DeleteData(lSQL)
        Catch Ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try

    End Sub


    ''' <summary>
    ''' Deletes the location data from the data table Record$LocationHist
    ''' </summary>		 
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Private Sub DeleteLocationHistory()

        'Deletes record from Record$LocationHist table
        Dim lSQL As String
        Try
            ' Deletes every history row of the location, not just the newest one.
            lSQL = "DELETE FROM Record$LocationHist " _
            & " WHERE LocationID = " & LocationID & " "
            DeleteData(lSQL)

        Catch Ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Get Location by ID
    ''' </summary>
    ''' <param name="plLocationID"></param>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Sub GetLocationById(ByVal plLocationID As Long, Optional ByVal psDataSource As String = "DataSource")
        ' Only the first returned row is used. When no row is found the properties are left
        ' unchanged. Errors are logged and raised again.
        Dim lsSql As String
        Dim ldtLocation As DataTable
        Try
            ' The SQL depends on GetDataSourceType. The Oracle and default forms add a RateCard1
            ' column taken from a related row through Record$LocationOPT, while DB2 reads only the
            ' location columns, so all three return the columns Initialise_Location reads.
            Select Case UCase(GetDataSourceType())
                Case "ORACLE"
                    lsSql = "SELECT Loc.*, (Select RL.RateCard from Record$Location RL  " & vbCrLf & _
                            " Inner join Record$LocationOpt RLOpt on RL.LocationID = RlOpt.ParentID " & _
                            " Inner Join Record$Location Loc on RlOpt.ID=LOC.LocationID " & _
                            " Where RL.RateCard > 0 and ROWNUM <= 1 ) RateCard1 " & _
                            " FROM Record$Location Loc  WHERE Loc.LocationId = " & plLocationID
                Case "DB2"
                    lsSql = "SELECT Loc.* FROM Record$Location Loc  WHERE Loc.LocationId = " & plLocationID
                Case Else
                    lsSql = "SELECT Loc.*, (Select Top 1 RateCard from Record$Location RL  " & vbCrLf & _
                           " Inner join Record$LocationOpt RLOpt on RL.LocationID = RlOpt.ParentID and RlOpt.ID=LOC.LocationID " & _
                           " Where RL.RateCard > 0 Order by PKID desc) RateCard1 " & _
                           " FROM Record$Location Loc  WHERE Loc.LocationId = " & plLocationID


            End Select

            ' Only Tables(0) of the returned set is used, read from the source named by
            ' psDataSource.
            ldtLocation = GetData(lsSql, "", Nothing, psDataSource).Tables(0)
            If ldtLocation.Rows.Count > 0 Then
                Call Initialise_Location(ldtLocation)
            End If

        Catch ex As Exception

            ErrorLog(DateTime.Now, "CoServer", "VRecLoc", "GetLocationById", ex.Message)
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            ' The table is disposed whether or not the load succeeded; by then Initialise_Location
            ' has already copied its values into the properties.
            If (Not ldtLocation Is Nothing) Then
                ldtLocation.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Only LocMapID, CreatedOfficeId and DesignationID are checked for DBNull; every other
    ''' column is cast directly. A NULL in one of them throws; the stack trace is logged and the
    ''' error raised again, so a partly filled object is not taken as loaded.
    ''' </summary>
    Private Sub Initialise_Location(ByVal pdtLocation As DataTable)
        Try

            With pdtLocation.Rows(0)
                ' On a fresh object LocationID is still 0 here, so the setters up to LocationID
                ' store values without raising change flags.
                ParentLocationID = CType(.Item("ParentLocationID"), Integer)
                LocationShortName = CType(.Item("LocationShortName"), String)
                LocationName = CType(.Item("LocationName"), String)
                LocationType = CType(.Item("LocationType"), Integer)
                GroupType = CType(.Item("GroupType"), Byte)
                ' A NULL LocMapID becomes 0, matching how 0 is written back as NULL.
                LocationMappingID = CType(IIf(IsDBNull(.Item("LocMapID")), 0, .Item("LocMapID")), Integer)
                FormationDate = CType(.Item("FormationDate"), Date)
                FormationOrderRef = CType(.Item("FormationOrderRef"), String)
                FormationOrderDate = CType(.Item("FormationOrderDate"), Date)
                ContactClassID = CType(.Item("ContactClsID"), Byte)
                ContactID = CType(.Item("ContactID"), Integer)
                CityClass = CType(.Item("CityClass"), Byte)
                Area = CType(.Item("Area"), Decimal)
                AreaUnit = CType(.Item("AreaUnit"), Integer)
                Population = CType(.Item("Population"), Integer)
                Address = CType(.Item("Address"), String)
                City = CType(.Item("City"), String)
                State = CType(.Item("State"), String)
                StdCode = CType(.Item("StdCode"), String)
                PhoneNo = CType(.Item("PhoneNo"), String)
                IsExternal = CType(.Item("IsExternal"), Byte)
                CreatedOn = CType(.Item("CreatedOn"), Date)
                ModifiedOn = CType(.Item("ModifiedOn"), Date)
                CreatedOfficeId = CType(IIf(IsDBNull(.Item("CreatedOfficeId")), 0, .Item("CreatedOfficeId")), Integer)
                OrgID = CType(.Item("OrgID"), Integer)
                Status = CType(.Item("Status"), Byte)
                ' From here the setters see a positive LocationID. RateCard, DDOCode, BCOCode,
                ' LOCNumber, LocatedAt and ParentLocationId2 flag any value that differs from what
                ' the object held before.
                LocationID = CType(.Item("LocationID"), Integer)
                Jurisdiction = CType(.Item("Jurisdiction"), String)
                OfficeCode = CType(.Item("OfficeCode"), String)
                ' A positive RateCard is kept, and zero or a negative value is stored as 0; for
                ' example, -3 becomes 0.
                If .Item("RateCard") > 0 Then
                    RateCard = CType(.Item("RateCard"), Integer)
                Else
                    RateCard = 0
                End If


                DesignationID = CType(IIf(IsDBNull(.Item("DesignationID")), 0, .Item("DesignationID")), Integer)
                DDOCode = CType(.Item("DDOCode"), String)
                BCOCode = CType(.Item("BCOCode"), String)
                LOCNumber = CType(.Item("LOCNumber"), String)
                LocatedAt = CType(.Item("LocatedAt"), Integer)
                ParentLocationId2 = CType(.Item("ParentLocationId2"), Integer)

                ' Runs last, once every property including LocationID holds the row's values.
                MyBase.FillLocation()
            End With
        Catch ex As Exception
            ErrorLog(DateTime.Now, "CoServer", "VRecLoc", "Initialise_Location", ex.StackTrace)
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Sub

#Region "ForSearching Location"

    ''' <summary>
    ''' Returns all the Child using Parent Id.
    ''' </summary>
    ''' <param name="plOrgID"></param>
    ''' <param name="psLocationID"></param>
    ''' <param name="psLocationType"></param>
    ''' <param name="penGroupType"></param>
    ''' <param name="psParentLocationID"></param>
    ''' <param name="psStatus"></param>
    ''' <param name="pbWithHistory"></param>
    ''' <param name="psLocationName"></param>
    ''' <return>DataTable</return>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Function GetLocations(ByVal plOrgID As Long, Optional ByVal psLocationID As String = "", Optional ByVal psLocationType As String = "", Optional ByVal penGroupType As GROUP_TYPE = GROUP_TYPE.All, Optional ByVal psParentLocationID As String = "", Optional ByVal psStatus As String = "", Optional ByVal pbWithHistory As Boolean = False, Optional ByVal psLocationName As String = "", Optional ByVal psIsExternal As String = "", Optional ByVal psSortOn As String = "R$LOPT.OptLevel,Loc.LocationName", Optional ByVal pbSortOrder As Boolean = True, Optional ByVal psName As String = "", Optional ByVal pbStartWith As Boolean = False, Optional ByVal psParentLocationID2 As String = "") As DataTable
        Dim lsSql As String
        ' lswhere starts as Nothing; VB concatenation treats that as "", so filters that are not
        ' used add nothing.
        Dim lswhere As String
        Try

            ' pbWithHistory switches ParentLocationID and seven extra columns to
            ' Record$LocationHist and gives one row per history entry. Without history, seven
            ' literal zeros keep the column count the same. Rows with a NULL OrgID are returned
            ' for any plOrgID. The Record$locationOPT join keeps only rows whose Id equals their
            ' ParentID, and it supplies OptLevel for sorting.
            lsSql = "SELECT Loc.LocationID,Loc.LocationShortName,Loc.LocationName," & _
                    " Loc.LocationType,Loc.GroupType,Loc.LocMapID, " & _
                    IIf(pbWithHistory, "LocHist.ParentLocationID, ", " Loc.ParentLocationID, ") & _
                    " Loc.FormationDate,Loc.FormationOrderRef,Loc.FormationOrderDate," & _
                    " Loc.ContactClsID,Loc.ContactID," & _
                    " Loc.CityClass,Loc.Area," & _
                    " Loc.AreaUnit,Loc.Population,Loc.Address," & _
                    " Loc.City,Loc.State,Loc.StdCode,Loc.PhoneNo,Loc.OrgID,Loc.Status," & _
                    IIf(pbWithHistory, "LocHist.Reason,LocHist.Remarks," & _
                        " LocHist.Status AS HISTORY_STATUS,LocHist.LocationName AS HISTORY_NAME," & _
                        " LocHist.FormationDate AS HISTORY_FORMATIONDATE," & _
                        " LocHist.FormationOrderRef HISTORY_FORMATIONORDERREF," & _
                        " LocHist.FormationOrderDate AS HISTORY_FORMATIONORDERDATE", _
                        "0,0,0,0,0,0,0") & _
                    ", PLoc.LocationName AS ParentLocationName, " & _
                    " Loc.isExternal, Loc.OfficeCode, Loc.CreatedOn,Loc.ModifiedOn, Loc.CreatedOfficeId, " & _
                    " (select COUNT(*) from  LocationMapping b where Loc.LocationID=b.LocMapId " & _
                    " and b.CategoryId=Loc.LocationType) as locMap, " & _
                    " Loc.Jurisdiction, " & _
                    " ISNULL(P.ShortName, '') AS EmployeeName,Loc.DDOCode,Loc.BCOCode,Loc.LOCNumber,Loc.LocatedAt," & _
                    "R$LOPT.OptLevel , Loc.ParentLocationId2" & _
                    " FROM Record$Location Loc" & _
                    IIf(pbWithHistory, " INNER JOIN Record$LocationHist LocHist ON Loc.LocationID = LocHist.LocationID", "") & " " & _
                    IIf(pbWithHistory, " LEFT OUTER JOIN Record$Location PLoc ON PLoc.LocationID = LocHist.ParentLocationID ", " LEFT OUTER JOIN Record$Location PLoc ON PLoc.LocationID = Loc.ParentLocationID ") & _
                    "  INNER JOIN ObjectCategory OC ON OC.CategoryId = Loc.LocationType " & _
                    " LEFT OUTER JOIN Person P ON P.PostID = Loc.LocationID " & _
                    " INNER JOIN Record$locationOPT R$LOPT ON R$LOPT.Id = Loc.LocationID and R$LOPT.Id =R$LOPT.ParentID " & _
                    " WHERE(Loc.OrgID IS NULL OR Loc.OrgID = " & plOrgID & ")"

            ' Each list filter goes through ToIdList, which rejects anything that is not a comma
            ' list of integers. That exception is caught below, and the function then returns
            ' Nothing.
            If Trim(psParentLocationID) <> "" Then
                lswhere = lswhere & " AND Loc.ParentLocationID IN (" & ToIdList(psParentLocationID) & ")"
            End If

            If Trim(psParentLocationID2) <> "" Then
                lswhere = lswhere & " AND Loc.ParentLocationId2 IN (" & ToIdList(psParentLocationID2) & ")"
            End If

            If psLocationType <> "" Then
                lswhere = lswhere & " AND Loc.LocationType IN (" & ToIdList(psLocationType) & ")"
            End If

            If psLocationID <> "" Then
                lswhere = lswhere & " AND Loc.LocationID IN (" & ToIdList(psLocationID) & ")"
            End If

            lsSql = lsSql & lswhere

            ' Example: GROUP_TYPE.PLACE adds AND Loc.GroupType = (2).
            If penGroupType <> GROUP_TYPE.All Then
                lsSql = lsSql & " AND Loc.GroupType = (" & penGroupType & ")"
            End If

            If psStatus <> "" Then
                lsSql = lsSql & " AND Loc.Status IN (" & ToIdList(psStatus) & ")"
            End If

            If psLocationName <> "" Then
                lsSql = lsSql & " AND Loc.LocationName IN (" & GetQuoteForIn(psLocationName) & ")"
            End If

            If psIsExternal <> "" Then
                lsSql = lsSql & " AND Loc.isExternal in (" & ToIdList(psIsExternal) & ")"
            End If

            ' pbStartWith True gives a prefix match and False a contains match: "Ra" becomes LIKE
            ' 'Ra%' or LIKE '%Ra%'. Apostrophes are doubled first.
            If psName <> "" Then
                lsSql = lsSql & " AND Loc.LocationName like '" & IIf(pbStartWith, "", "%") & Replace(psName, "'", "''") & "%'"
            End If

            ' Only letters, digits, spaces and _ $ . , [ ] may appear, so "Loc.LocationName"
            ' passes and "LEN(Loc.LocationName)" is refused for its parentheses; a refusal also
            ' ends in Nothing.
            If Not IsSortList(psSortOn) Then
                Throw New ArgumentException("Invalid sort expression.", "psSortOn")
            End If
            ' The direction is appended once at the end, so it applies only to the last sort
            ' column. Example: the default with pbSortOrder False becomes
            ' R$LOPT.OptLevel,Loc.LocationName DESC, with OptLevel still ascending.
            lsSql = lsSql & " Order by " & psSortOn & "  " & IIf(pbSortOrder = True, "Asc", "DESC")
            ' Always reads from "DataSource", unlike GetLocationById. Any failure above leaves the
            ' result as Nothing because the Catch is empty.
            GetLocations = GetData(lsSql, , , "DataSource").Tables(0)

        Catch Ex As Exception
        End Try
    End Function

#End Region
#Region "Mapping"
    ''' <summary>
    ''' Getting mapping ID from table Record$LocationMapping
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Function GetLocationMappingID(ByVal psStateIDName As String, ByVal psDistrictIDName As String, ByVal psTalukaIDName As String, ByVal psCityIDName As String, ByVal psVillageIDName As String, ByVal psBlockIDName As String, ByVal psPostOfficeIDName As String, ByVal psPanchayatIDName As String, ByVal psCountryIDName As String, ByVal psISDCode As String, ByVal psSTDCode As String, ByVal psPinCode As String) As Long
        ' All twelve fields must match for an existing ID to be reused, so a difference in any
        ' one name, code or ID inserts a new mapping row. The "L" part of each IDName argument
        ' goes to the ID column as a number and the "R" part to the name column. Returns 0 if
        ' the lookup or the insert fails, or an "L" part is not a number.
        Dim lsSql As String
        Dim llMappingID As Long
        Dim lsMapping As Object
        Try
            'Dont want to insert a record which is exactly the same in every field
            'Thats why we check for the entire record and not just for ID
            lsSql = "SELECT ID FROM Record$LocationMapping " _
                    & "WHERE " _
                    & " StateName = " & GetQuote(GetSplit(psStateIDName, "R")) _
                    & " AND " _
                    & " StateID = " & CLng(GetSplit(psStateIDName, "L")) & "" _
                    & " AND " _
                    & " DistrictName = " & GetQuote(GetSplit(psDistrictIDName, "R")) _
                    & " AND " _
                    & " DistrictID = " & CLng(GetSplit(psDistrictIDName, "L")) & "" _
                    & " AND " _
                    & " TalukaName = " & GetQuote(GetSplit(psTalukaIDName, "R")) _
                    & " AND " _
                    & " TalukaID = " & CLng(GetSplit(psTalukaIDName, "L")) & "" _
                    & " AND " _
                    & " CityName = " & GetQuote(GetSplit(psCityIDName, "R")) _
                    & " AND " _
                    & " CityID = " & CLng(GetSplit(psCityIDName, "L")) & "" _
                    & " AND " _
                    & " VillageName = " & GetQuote(GetSplit(psVillageIDName, "R")) _
                    & " AND " _
                    & " VillageID = " & CLng(GetSplit(psVillageIDName, "L")) & "" _
                    & " AND " _
                    & " BlockName = " & GetQuote(GetSplit(psBlockIDName, "R")) _
                    & " AND " _
                    & " BlockID = " & CLng(GetSplit(psBlockIDName, "L")) & "" _
                    & " AND " _
                    & " PostOfficeName = " & GetQuote(GetSplit(psPostOfficeIDName, "R")) _
                    & " AND " _
                    & " PostOfficeID = " & CLng(GetSplit(psPostOfficeIDName, "L")) & "" _
                    & " AND " _
                    & " PanchayatName = " & GetQuote(GetSplit(psPanchayatIDName, "R")) _
                    & " AND " _
                    & " PanchayatID = " & CLng(GetSplit(psPanchayatIDName, "L")) & "" _
                    & " AND " _
                    & " CountryName = " & GetQuote(GetSplit(psCountryIDName, "R")) _
                    & " AND " _
                    & " CountryID = " & CLng(GetSplit(psCountryIDName, "L")) & "" _
                    & " AND " _
                    & " ISDCode = " & GetQuote(psISDCode) _
                    & " AND " _
                    & " StdCode = " & GetQuote(psSTDCode) _
                    & " AND " _
                    & " PinCode = " & GetQuote(psPinCode) _
                    & ""
            ' Nothing from GetValue means no identical row exists, so a new one is inserted and
            ' its ID returned; otherwise the found ID is parsed from its text.
            lsMapping = GetValue(lsSql)

            If lsMapping Is Nothing Then
                llMappingID = InsertLocationMapping(psStateIDName, psDistrictIDName, psTalukaIDName, psCityIDName, psVillageIDName, psBlockIDName, psPostOfficeIDName, psPanchayatIDName, psCountryIDName, psISDCode, psSTDCode, psPinCode)
            Else
                llMappingID = CLng(lsMapping.ToString())

            End If

        Catch Ex As Exception

        End Try

        Return llMappingID
    End Function

    ''' <summary>
    ''' inserting a new record into data table Record$LocationMapping
    ''' </summary>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Private Function InsertLocationMapping(ByVal psStateIDName As String, ByVal psDistrictIDName As String, ByVal psTalukaIDName As String, ByVal psCityIDName As String, ByVal psVillageIDName As String, ByVal psBlockIDName As String, ByVal psPostOfficeIDName As String, ByVal psPanchayatIDName As String, ByVal psCountryIDName As String, ByVal psISDCode As String, ByVal psSTDCode As String, ByVal psPinCode As String) As Long
        Dim lsSql As String
        Dim llMappingID As Long
        Try

            ' The column order differs from the SELECT in GetLocationMappingID, but each name and
            ' ID pair is taken from the same argument, so a row inserted here is found by that
            ' SELECT the next time.
            lsSql = "INSERT INTO Record$LocationMapping " _
                  & "(CountryName,CountryID, " _
                  & "StateName,StateID,DistrictName, DistrictID," _
                  & "CityName,CityID," _
                   & "TalukaName,TalukaID," _
                    & "BlockName, BlockID," _
                    & "VillageName,VillageID," _
                    & "PostOfficeName,PostOfficeID, " _
                    & "PanchayatName,PanchayatID,ISDCode,STDCode,PinCode)  " _
                    & "VALUES (" _
                    & GetQuote(GetSplit(psCountryIDName, "R")) & "," & CLng(GetSplit(psCountryIDName, "L")) & "" _
                    & ", " _
                    & GetQuote(GetSplit(psStateIDName, "R")) & ", " & CLng(GetSplit(psStateIDName, "L")) & " , " _
                    & GetQuote(GetSplit(psDistrictIDName, "R")) & " , " & CLng(GetSplit(psDistrictIDName, "L")) & " , " _
                    & GetQuote(GetSplit(psCityIDName, "R")) & " , " & CLng(GetSplit(psCityIDName, "L")) & " , " _
                    & GetQuote(GetSplit(psTalukaIDName, "R")) & " , " & CLng(GetSplit(psTalukaIDName, "L")) & " , " _
                    & GetQuote(GetSplit(psBlockIDName, "R")) & " , " & CLng(GetSplit(psBlockIDName, "L")) & ", " _
                    & GetQuote(GetSplit(psVillageIDName, "R")) & " , " & CLng(GetSplit(psVillageIDName, "L")) & ", " _
                    & GetQuote(GetSplit(psPostOfficeIDName, "R")) & " , " & CLng(GetSplit(psPostOfficeIDName, "L")) & ", " _
                    & GetQuote(GetSplit(psPanchayatIDName, "R")) & " ," & CLng(GetSplit(psPanchayatIDName, "L")) & " ," _
                    & GetQuote(psISDCode) & ", " & GetQuote(psSTDCode) & ", " & GetQuote(psPinCode) _
                    & ")"

            ' AddData returns the new ID. The empty Catch leaves 0 on any failure, and
            ' GetLocationMappingID passes that 0 on.
            llMappingID = AddData(lsSql, "Record$LocationMapping")

        Catch Ex As Exception

        End Try

        Return llMappingID
    End Function

    ''' <summary>
    ''' Checking for the duplicacy of Locationname
    ''' </summary>
    ''' <param name="psLocationName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Private Function DuplicateName(ByVal psLocationName As String) As Boolean
        ' When LocationID is above 0 the row itself is excluded, so an existing location
        ' keeping its own name is not a duplicate. A failed query is raised.
        Dim lsSQL As String
        Dim lsDuplicateID As Object
        Try
            'SELECT
            lsSQL = "SELECT LocationID FROM Record$Location" _
                & " WHERE " _
                & " LocationName = " & GetQuote(psLocationName) _
                & " AND " _
                & " LocationType = " & LocationType _
                & " AND " _
                & " GroupType = " & GroupType _
                & "" _
                & IIf(LocationID > 0, "AND LocationID <> " & LocationID & " ", "")
            ' Any returned LocationID means another row of the same type and group already has
            ' this name.
            lsDuplicateID = GetValue(lsSQL)

            If Not lsDuplicateID Is Nothing Then

                DuplicateName = True
            Else
                DuplicateName = False
            End If
        Catch Ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)

        End Try


    End Function

    ''' <summary>
    ''' Checking for the duplicacy of Locationshortname 
    ''' </summary>
    ''' <param name="psLocationShortName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Private Function DuplicateShortName(ByVal psLocationShortName As String) As Boolean
        Dim lsSQL As String
        Dim lsDuplicateID As Object
        Try
            'SELECT
            lsSQL = "SELECT LocationID FROM Record$Location" _
                & " WHERE " _
                & " LocationShortName = " & GetQuote(psLocationShortName) _
                & " AND " _
                & " LocationType = " & LocationType _
                & " AND " _
                & " GroupType = " & GroupType _
                & "" _
                & IIf(LocationID > 0, "AND LocationID <> " & LocationID & " ", "")
            lsDuplicateID = GetValue(lsSQL)

            If Not lsDuplicateID Is Nothing Then

                DuplicateShortName = True
            Else
                DuplicateShortName = False
            End If
        Catch Ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)

        End Try


    End Function

    ''' <summary>
    ''' Getting mapping records from the table Record$LocationMapping
    ''' </summary>
    ''' <param name="psLocationMappingID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Function GetLocationsOfMappingID(ByVal psLocationMappingID As String) As DataTable
        Dim lsSql As String
        Try

            ' psLocationMappingID may list several IDs; ToIdList checks them, and a bad list or a
            ' failed query returns Nothing.
            lsSql = "SELECT ID,CountryName,CountryID,StateName,StateID,DistrictName,DistrictID," _
                    & " CityName,CityID,TalukaName,TalukaID,BlockName,BlockID,VillageName,VillageID," _
                    & " PostOfficeName,PostOfficeID,PanchayatName,PanchayatID,ISDCode,STDCode,PinCode" _
                    & " FROM Record$LocationMapping " _
                    & " WHERE(ID IN (" & ToIdList(psLocationMappingID) & "))"
            GetLocationsOfMappingID = GetData(lsSql, , , "DataSource").Tables(0)

        Catch Ex As Exception
        End Try

    End Function
    Public Function GetOfficeConstituency(ByVal psOfficeID As String) As DataTable
        Dim lsSql As String
        Try

            ' The mapping's ConstituencyID is joined to ConstituencyTypeID to fetch
            ' ConstituencyName, so the inner join drops mappings that have no matching type row.
            ' Several office IDs may be passed at once.
            lsSql = "SELECT OCM.ID,OCM.OfficeID,OCM.ConstituencyID,RC.ConstituencyName,OCM.ConstituencyType" _
                    & " FROM OfficeConstituencyMapping OCM" _
                    & " INNER JOIN Record$Constituency_Types RC ON RC.ConstituencyTypeID = OCM.ConstituencyID" _
                    & " WHERE(OfficeID IN (" & ToIdList(psOfficeID) & "))"
            GetOfficeConstituency = GetData(lsSql, , , "DataSource").Tables(0)

        Catch Ex As Exception
        End Try

    End Function


#End Region
#Region "Used for Voucher Creation"
    ''' <summary>
    ''' Returns the LocationID of a matching location as a String, creating the location when none
    ''' matches. It returns Nothing when the lookup, the creation or the read-back fails.
    ''' </summary>
    Public Function GetLocationByName(ByVal psLocationName As String, Optional ByVal psLocationShortName As String = "", Optional ByVal pbtLocationType As Byte = 0, Optional ByVal piParentLocationID As Integer = 0, Optional ByVal piOrgID As Integer = 0) As String
        Dim lsSQL As String
        Dim ldt As DataTable
        Dim loRec As VRecordLocation

        Try
            ' Only the name is always matched. Type, parent and organisation are added only when
            ' above 0, and an organisation filter also accepts rows with no OrgID.
            lsSQL = " SELECT LocationID FROM Record$Location" & _
                    " WHERE LocationName = " & GetQuote(psLocationName)

            If pbtLocationType > 0 Then
                lsSQL = lsSQL & " AND LocationType = " & pbtLocationType
            End If

            If piParentLocationID > 0 Then
                lsSQL = lsSQL & " AND  ParentLocationID = " & piParentLocationID & " "
            End If

            If piOrgID > 0 Then
                lsSQL = lsSQL & " AND (OrgID = " & piOrgID & " OR OrgID IS Null)"
            End If

            ldt = GetData(lsSQL, , , "DataSource").Tables(0)
            If ldt.Rows.Count = 0 Then
                ' Builds the new location on a separate object, so this instance's properties and
                ' flags stay untouched.
                loRec = New VRecordLocation
                loRec.LocationName = psLocationName
                ' Left keeps at most the first five characters; a shorter or empty value is kept
                ' as it is.
                loRec.LocationShortName = Left(psLocationShortName, 5)
                loRec.LocationType = pbtLocationType
                ' Example: CITY (8) is above SUB_DIVISION (5) and gets GROUP_TYPE.PLACE, while
                ' DIVISION (4) or 0 gets OFFICE.
                loRec.GroupType = IIf(pbtLocationType > LOCATION_TYPE.SUB_DIVISION, GROUP_TYPE.PLACE, GROUP_TYPE.OFFICE)
                loRec.Status = STATUS_TYPE.CREATE
                loRec.ParentLocationID = piParentLocationID
                ' The organisation is fixed at 1 whatever piOrgID was, and the read-back below
                ' also asks for organisation 1.
                loRec.OrgID = 1
                ' CreateLocation does not throw. If it failed, the read-back finds no row, and
                ' Rows(0) throws into the empty Catch.
                loRec.CreateLocation()
                ' Looks the new row up again by type, parent and name through GetLocations, whose
                ' first column is LocationID.
                ldt = loRec.GetLocations(1, , pbtLocationType, , piParentLocationID, , , psLocationName)
                GetLocationByName = ldt.Rows(0).Item(0)
                ' Exit Try skips the line below, which serves the case where a matching row
                ' already existed.
                Exit Try
            End If
            GetLocationByName = CStr(ldt.Rows(0).Item(0))

        Catch ex As Exception
        End Try

    End Function


    Public Function GetDivisions(ByVal plOrgID As Long, ByVal piParentID As Integer) As DataTable
        Dim lsSql As String
        Try

            lsSql = " SELECT Loc.LocationID,Loc.LocationShortName,Loc.LocationName, " & _
                    " Loc.LocationType,Loc.GroupType,Loc.LocMapID,Loc.ParentLocationID, " & _
                    " Loc.FormationDate,Loc.FormationOrderRef,Loc.FormationOrderDate, " & _
                    " Loc.ContactClsID,Loc.ContactID, Loc.CityClass,Loc.Area, " & _
                    " Loc.AreaUnit,Loc.Population,Loc.Address, " & _
                    " Loc.City,Loc.State,Loc.StdCode,Loc.PhoneNo,Loc.OrgID,Loc.Status " & _
                    " FROM Record$Location Loc where locationtype = 4 "
            ' Wraps the query in one IF / ELSE batch keyed on piParentID's LocationType. Type 1 or
            ' 13 returns every type-4 location, type 2 those whose parent is a direct child of
            ' piParentID, and type 3 those directly under piParentID. Any other type returns only
            ' piParentID itself, and only if it is type 4. Example: a type-2 parent with children
            ' 21 and 22 returns the divisions under 21 or 22.
            lsSql = "if (Select LocationType from Record$Location where LocationID = " & piParentID & ") in (1,13)" & vbCrLf & _
                    lsSql & vbCrLf & _
                   "else if (Select LocationType from Record$Location where LocationID = " & piParentID & ") = 2 " & vbCrLf & _
                    lsSql & " and Loc.ParentLocationID IN (SELECT Loc.LocationID FROM Record$Location Loc  " & _
                    " WHERE Loc.ParentLocationID = " & piParentID & ")" & vbCrLf & _
                    "else if (Select LocationType from Record$Location where LocationID = " & piParentID & ") = 3 " & vbCrLf & _
                    lsSql & " and Loc.ParentLocationID = " & piParentID & vbCrLf & _
                    "else " & vbCrLf & _
                    lsSql & " and Loc.LocationID = " & piParentID
            lsSql = lsSql & " Order by Loc.LocationName ASC"
            GetDivisions = GetData(lsSql, , , "DataSource").Tables(0)

        Catch Ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Gets the Jurisdiction By loc Id..
    ''' </summary>
    ''' <param name="plOrgID"></param>
    ''' <param name="piOfficeID"></param>
    ''' <return>DataTable ldtLocation</return>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Function GetJurisdictionDS(ByVal plOrgID As Long, ByVal piOfficeID As Integer) As DataTable

        Dim lsSql As String
        Dim ldtLocation As DataTable
        Try

            Select Case UCase(GetDataSourceType())
                Case "ORACLE"
                    lsSql = " Select  LocationID,LocationName, " & _
                    " Replace((isnull(TO_CHAR(LocationID) || ',','') || isnull(Jurisdiction,'') || Space(20) ) , ',' || Space(20) , '') as Jurisdiction " & _
                    " FROM Record$Location" & _
                   " WHERE LocationID in (" & GetJurisdiction(plOrgID, piOfficeID) & ")"
                Case Else
                    ' Puts the location's own ID in front of its stored Jurisdiction list.
                    ' Example: ID 12 with Jurisdiction "5,6" gives "12,5,6" followed by twenty
                    ' spaces. With a NULL Jurisdiction, "12," plus twenty spaces matches the
                    ' Replace pattern and leaves "12".
                    lsSql = " Select  LocationID,LocationName, " & _
                    " Replace((isnull(cast(LocationID as varchar(10)) + ',','') +  isnull(Jurisdiction,'') + Space(20) ) , ',' + Space(20) , '') as Jurisdiction " & _
                    " FROM Record$Location" & _
                   " WHERE LocationID in (" & GetJurisdiction(plOrgID, piOfficeID) & ")"

            End Select

            ldtLocation = GetData(lsSql, , , "DataSource").Tables(0)

        Catch Ex As Exception
        End Try
        ' Nothing when any step failed, including an empty result from GetJurisdiction, because
        ' the table is assigned only after a successful query.
        Return ldtLocation
    End Function


#End Region

#Region "Hierarchy Function"
    ''' <summary>
    ''' Gets the jurisdiction list for the given Id.
    ''' </summary>
    ''' <param name="plOrgID"></param>
    ''' <param name="psId"></param>
    ''' <return>String</return>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Function GetJurisdiction(ByVal plOrgID As Long, ByVal psId As String) As String
        Dim lsSql As String
        Try


            ' psId is normalised first; an invalid list throws, and the function then returns "".
            psId = ToIdList(psId)
            ' The ID list from clsFunctions.GetRelative in the GetParent direction is used both as
            ' the start of the result and as the IN list for reading Jurisdiction.
            lsSql = clsFunctions.GetRelative("Record$Location", psId, clsEnums.TypeofHierarchy.GetParent, 0, True)
            ' GetList appends the Jurisdiction values of those same locations after a comma.
            lsSql = lsSql & "," & GetList("Jurisdiction", "Record$Location", "LocationID in (" & lsSql & ")")
            ' Trims spaces and any leading or trailing commas. Example: "3,7," from an empty
            ' GetList result becomes "3,7", and "3,7,9,10" stays as it is.
            lsSql = lsSql.Trim.TrimEnd(",").TrimStart(",")

            Return lsSql


        Catch ex As Exception

            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Throws when psCheckWithColumn in psCheckWithTable equals the current LocationID, and
    ''' DeleteLocation maps the message to an error code. Table and column names go into the SQL as
    ''' given; the only callers pass fixed literals from DeleteLocation.
    ''' </summary>
    Private Sub IsRefferedWith(ByVal psCheckWithTable As String, ByVal psCheckWithColumn As String)
        Dim ldt As DataTable
        Dim lsReffered As String

        Dim lsSql As New System.Text.StringBuilder
        lsSql.Append("SELECT ").Append(psCheckWithColumn).Append(" FROM ").Append(psCheckWithTable).Append(" WHERE ").Append(psCheckWithColumn).Append("=").Append(LocationID)

        ldt = GetData(lsSql.ToString, , , "DataSource").Tables(0)
        ' A pair other than Person.PostID or Department.DeptHeadID leaves lsReffered empty, giving
        ' "Reffered With ", which DeleteLocation maps to ERROR_UNKNOWN.
        If ldt.Rows.Count > 0 Then
            Select Case psCheckWithTable.ToUpper
                Case "PERSON"
                    Select Case psCheckWithColumn.ToUpper
                        Case "POSTID"
                            lsReffered = "Employee"
                    End Select

                Case "DEPARTMENT"
                    Select Case psCheckWithColumn.ToUpper
                        Case "DEPTHEADID"
                            lsReffered = "Department Head"
                    End Select
            End Select
            ' The message must match the Case texts in DeleteLocation exactly, including their
            ' spelling.
            Throw New Exception("Reffered With " & lsReffered)
        End If

    End Sub


    ''' <summary>
    ''' Gets the relatives of the given location Ids in the hierarchy.
    ''' </summary>
    ''' <param name="psId"></param>
    ''' <param name="penType"></param>
    ''' <param name="piLevel"></param>
    ''' <param name="piLocationCat"></param>
    ''' <return>DataTable ldtbLocation</return>
    ''' <remarks>
    ''' Multiple Ids may be separated by comma(,).
    ''' piLevel is not used.
    ''' </remarks>
    ''' <history>
    ''' </history>
    Public Function GetRelative(ByVal psId As String, ByVal penType As clsEnums.TypeofHierarchy, ByVal piLevel As Integer, Optional ByVal piLocationCat As Integer = 0) As DataTable
        Dim lsSql As String
        Dim ldtbLocation As DataTable
        Try
            psId = ToIdList(psId)
            lsSql = " select * from Record$Location RL " & _
            " inner join Record$LocationOPT RLOPT on "

            ' GetParent returns locations that appear as ID in Record$LocationOPT rows whose
            ' ParentID is in psId. GetChild returns locations that appear as ParentID in rows
            ' whose ID is in psId. Both returns either set, and a location matched by several rows
            ' appears once per row.
            Select Case penType
                Case clsEnums.TypeofHierarchy.GetParent
                    lsSql = lsSql & " RLOPT.ID = RL.LocationID and RLOPT.ParentID in (" & psId & ")"
                Case clsEnums.TypeofHierarchy.GetChild
                    lsSql = lsSql & " RLOPT.ParentID = RL.LocationID and RLOPT.ID in (" & psId & ")"
                Case clsEnums.TypeofHierarchy.Both
                    lsSql = lsSql & " (RLOPT.ID = RL.LocationID and RLOPT.ParentID in (" & psId & ")) or (RLOPT.ParentID = RL.LocationID and RLOPT.ID in (" & psId & "))"
            End Select

            ' A piLocationCat of 0 means every type, and a positive value keeps only that
            ' LocationType; results are sorted by LocationName.
            lsSql = lsSql & IIf(piLocationCat > 0, " Where LocationType in (" & piLocationCat & ")", "") & " Order by LocationName "

            ldtbLocation = GetData(lsSql, , , "DataSource").Tables(0)

            Return ldtbLocation

        Catch ex As Exception

        Finally
            ' Clearing the local after Return does not affect the value already returned. On a
            ' failure, the function returns Nothing.
            ldtbLocation = Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Parses each comma-separated part as a Long with the invariant culture and rebuilds the list
    ''' from the parsed values. Example: " 12, 007,-3" becomes "12,7,-3". "12,,3" or "" has an empty
    ''' part and throws ArgumentException.
    ''' </summary>
    Private Function ToIdList(ByVal psIds As String) As String
        Dim laParts() As String = psIds.Split(","c)
        Dim llValue As Long
        For liCtr As Integer = 0 To laParts.Length - 1
            If Not Long.TryParse(laParts(liCtr).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, llValue) Then
                Throw New ArgumentException("Invalid identifier list.", "psIds")
            End If
            laParts(liCtr) = llValue.ToString(CultureInfo.InvariantCulture)
        Next
        Return String.Join(",", laParts)
    End Function

    ''' <summary>
    ''' Returns False for Nothing or blank text and for any character outside letters, digits, space
    ''' and _ $ . , [ ]. Example: "Loc.LocationName,[Loc].City" passes, while "Loc.LocationName;"
    ''' fails on the semicolon.
    ''' </summary>
    Private Function IsSortList(ByVal psSortOn As String) As Boolean
        If psSortOn Is Nothing OrElse psSortOn.Trim() = "" Then Return False
        For Each lcChar As Char In psSortOn
            If Not (Char.IsLetterOrDigit(lcChar) OrElse "_$.,[] ".IndexOf(lcChar) >= 0) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Only suppresses finalization for this instance.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

End Class
#End If
