Namespace RTCP


'Low layer definition from ffmpeg rtcp.h begin
#Region "Rtcp"

''' <summary>
''' Values match the RTCP packet type byte that follows the first header byte.
''' </summary>
Public Enum IANA_RTCP_TYPE
	RTCP_FIR = 192
	RTCP_NACK = 193
	RTCP_SR = 200
	RTCP_RR = 201
	RTCP_SDES = 202
	RTCP_BYE = 203
	RTCP_APP = 204
	RTCP_VOIPMETRICS = 207
End Enum


''' <summary>
''' Item codes carried in the first byte of each SDES item; zero ends a list.
''' </summary>
Public Enum IANA_RTCP_SDES
	RTCP_SDES_END = 0
	RTCP_SDES_CNAME = 1
	RTCP_SDES_NAME = 2
	RTCP_SDES_EMAIL = 3
	RTCP_SDES_PHONE = 4
	RTCP_SDES_LOC = 5
	RTCP_SDES_TOOL = 6
	RTCP_SDES_NOTE = 7
	RTCP_SDES_PRIV = 8
End Enum


#End Region

'Low layer definition from ffmpeg rtcp.h end
End Namespace
