Namespace GBPlatform
    ''' <summary>
    ''' Byte tags for vehicle, owner, driver, cargo and route fields. The values run contiguously
    ''' from 0x00 to 0x1D, giving 30 members with no gaps, so a new tag needs a value outside that
    ''' range to stay distinct.
    ''' </summary>
    Public Enum EnumVehicleStatusInfo As Byte
        经营权到期提醒 = &H0
        VIN号 = &H1
        driver_vin = &H2
        trailer_vin = &H3
        vehicle_Nationality = &H4
        Vehicle_Type = &H5
        RTPN = &H6
        OWERS_NAME = &H7
        Owers_orig_id = &H8
        Owers_tel = &H9
        RTOLN = &HA
        vehicle_mode = &HB
        Vehicle_Color = &HC
        Vehicle_Orig_ID = &HD
        Driver_Info = &HE
        Guards_Info = &HF
        approve_tonnage = &H10
        dg_type = &H11
        cargo_name = &H12
        cargo_tonnage = &H13
        origin = &H14
        destination = &H15
        Tssl = &H16
        Bussiness_Area = &H17
        BanLine_Type = &H18
        Seats = &H19
        Bus_Origin = &H1A
        Bus_Destination = &H1B
        Des_St = &H1C
        Departure_ST = &H1D
    End Enum
End Namespace
