' Describes the RRMX XML document as plain public structures that XmlSerializer reads and writes,
' with BExDeSer_RRMX as the root element. The root holds one connection block, one open-object
' block, three text elements, a variable table and a GUI flag. Attributes alone decide the element
' names and how Nothing is written, and no methods or shared state are involved.
Imports System.Xml
Imports System.Xml.Serialization
#Region "RRMX serialization"

<XmlRoot("RRMX")>
Public Structure BExDeSer_RRMX
  <XmlElement("CONNECTION")>
  Public Connection As BExDeSer_Connection
  <XmlElement("OPEN_OBJECT")>
  Public OpenObject As BExDeSer_OpenObject

  ''' <summary>
  ''' With IsNullable True, a field left as Nothing is written as an empty element marked xsi:nil
  ''' instead of being dropped.
  ''' </summary>
  <XmlElement(ElementName:="TOOL", IsNullable:=True)>
  Public Tool As String
  <XmlElement(ElementName:="MIN_ANA_VERSION", IsNullable:=True)>
  Public MinAnaVersion As String
  <XmlElement(ElementName:="MESSAGE", IsNullable:=True)>
  Public Message As String

  ''' <summary>
  ''' VAR_TABLE wraps one RRX_VAR element per array entry, and when Var is Nothing the wrapper is
  ''' omitted.
  ''' </summary>
  <XmlArray("VAR_TABLE")>
  <XmlArrayItem("RRX_VAR")>
  Public Var() As BExDeSer_Var

  <XmlElement("WITH_GUI")>
  Public With_GUI As Boolean
End Structure

Public Structure BExDeSer_Connection
  ''' <summary>
  ''' With IsNullable False, a Nothing value here is left out of the output.
  ''' </summary>
  <XmlElement(ElementName:="SYSTEM", IsNullable:=False)>
  Public System As String
  <XmlElement(ElementName:="USER", IsNullable:=False)>
  Public User As String
  <XmlElement(ElementName:="LANGUAGE", IsNullable:=False)>
  Public Language As String
  <XmlElement(ElementName:="SERVER", IsNullable:=False)>
  Public Server As String
  <XmlElement(ElementName:="SYSNO", IsNullable:=False)>
  Public SysNo As String
  <XmlElement(ElementName:="CLIENT", IsNullable:=False)>
  Public Client As String
  <XmlElement(ElementName:="SNCNAME", IsNullable:=True)>
  Public SNCName As String
  <XmlElement(ElementName:="SNCQUALITY", IsNullable:=True)>
  Public SNCQuality As String
  <XmlElement(ElementName:="TICKET", IsNullable:=True)>
  Public Ticket As String
  <XmlElement(ElementName:="TICKET2", IsNullable:=True)>
  Public Ticket2 As String
  <XmlElement(ElementName:="ROUTER", IsNullable:=True)>
  Public Router As String
End Structure

Public Structure BExDeSer_OpenObject
  <XmlElement(ElementName:="WBID", IsNullable:=True)>
  Public WorkbookID As String
  <XmlElement(ElementName:="COMPID", IsNullable:=True)>
  Public QueryID As String
End Structure

''' <summary>
''' These fields have no attributes, so each element is named exactly as its field is spelled, and
''' the *_LEN values are kept as text.
''' </summary>
Public Structure BExDeSer_Var
  Public VNAM As String
  Public VARTYP As String
  Public VPARSEL As String
  Public SIGN As String
  Public OPT As String
  Public LOW As String
  Public LOW_EXT As String
  Public HIGH As String
  Public HIGH_EXT As String
  Public LOWTXT As String
  Public LOWTXT_LEN As String
  Public HIGHTXT As String
  Public HIGHTXT_LEN As String
  Public HRYTXT As String
  Public HRYTXT_LEN As String
  Public VTXT As String
  Public VTXT_LEN As String
  Public HELP_AVAIL As String
  Public MSG_NR As String
  Public IOBJNM As String
  Public LOW_CMP As String
End Structure

#End Region
