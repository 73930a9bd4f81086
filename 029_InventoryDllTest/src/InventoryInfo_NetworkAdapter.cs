/*
 * Gathers network adapter inventory from WMI into an XML document and, separately, fills adapter
 * fields from named key/value pairs. CollectInfo queries Win32_NetworkAdapter through the
 * inherited _OMS scope. It joins each adapter to its Win32_NetworkAdapterConfiguration row by
 * Index and writes every non-null property as a child element, so a missing value produces no
 * element. SetSingleInfo takes one key at a time, uppercases it and stores the value in a string
 * field that a read-only property exposes. The two paths share no state: CollectInfo never touches
 * the fields, and only SetSingleInfo assigns them.
 */
using log4net;
using System;
using System.Management;
using System.Reflection;
using System.Xml;

namespace InventoryDllTest
{
	/// <summary>
	/// Overrides SetSingleInfo and CollectInfo from InventoryInfo_Base; the _OMS scope that
	/// CollectInfo passes to every WMI search is declared outside this class, so it comes from that
	/// base.
	/// </summary>
	public class InventoryInfo_NetworkAdapter : InventoryInfo_Base
	{
		/// <summary>
		/// Only the DNS address block in CollectInfo writes to this logger; every other failure in
		/// this class is swallowed without a log entry.
		/// </summary>
		private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
	
		#region class members
	
		/// <summary>
		/// Every field starts as the empty string rather than null; the first-value checks for
		/// _strIPAddress and _strIPSubnet and the comma joining of list fields depend on that
		/// starting value.
		/// </summary>
		private string	_strType="";
		private string	_strAvailability="";
		private string	_strCaption="";
		private string	_strDatabasePath="";
		/// <summary>
		/// Holds a comma-separated list when filled through the DEFAULTIPGATEWAYS key, or a single
		/// value when set through DEFAULTGATEWAY.
		/// </summary>
		private string	_strDefIPGateways="";
		private string	_strDesc="";
		private string	_strDHCPEnabled="";
		private string	_strDHCPLeaseExpires="";
		private string	_strDHCPLeaseObtained="";
		private string	_strDHCPServer="";
		private string	_strDNSDomain="";
		private string	_strDNSEnabledForWINSResolution="";
		private string	_strDNSHostName="";
		/// <summary>
		/// Comma-separated list that grows by one entry for each DNSADDRESSES call.
		/// </summary>
		private string	_strDNSAddresses="";
		private string	_strIPEnabled="";
		private string	_strIPFilterEn="";
		private string	_strIPPortEn="";
		private string	_strUseZero="";
		private string	_strIPX="";
		private string	_strServName="";
		private string	_strTcpipNetbiosOpt="";
		private string	_strTcpNumCon="";
		private string	_strWINSEnableLMHostsLookup="";
		private string	_strWINSPrimServ="";
		private string	_strWINSSecServ="";
		/// <summary>
		/// Keeps only the first non-empty address received; later ones are ignored.
		/// </summary>
		private string	_strIPAddress="";
		/// <summary>
		/// Keeps only the first non-empty subnet mask received, like _strIPAddress.
		/// </summary>
		private string	_strIPSubnet="";
		private string	_strDevID="";
		private string	_strMACAddress="";
		private string	_strMan="";
		private string	_strMaxSpeed="";
		private string	_strName="";
		private string	_strNetConID="";
		private string	_strNetConStat="";
		private string	_strSpeed="";
		private string	_strStatus="";

		#endregion class members

	
		#region properties
   
		/// <summary>
		/// Each property just returns its backing field, which stays empty until SetSingleInfo
		/// receives a matching key.
		/// </summary>
		public string	Type		{ get { return _strType; } }
 	
		public string	Availability		{ get { return _strAvailability; } }
  
		public string	Caption		{ get { return _strCaption; } }
 
		public string DatabasePath
		{
			get { return _strDatabasePath; }
		}
		public string	DefaultIPGateways		{ get { return _strDefIPGateways; } }
 
		public string	Description		{ get { return _strDesc; } }
 
		public string DHCPEnabled		{ get { return _strDHCPEnabled; } }
 
		public string DHCPLeaseExpires		{ get { return _strDHCPLeaseExpires; } }
  
		public string DHCPLeaseObtained		{ get { return _strDHCPLeaseObtained; } }
 
		public string DHCPServer		{ get { return _strDHCPServer; } }
 
		public string DNSDomain		{ get { return _strDNSDomain; } }
 
		public string DNSEnabledForWINSResolution		{ get { return _strDNSEnabledForWINSResolution; } }
 
		public string DNSHostName		{ get { return _strDNSHostName; } }
 
		public string DNSAddresses		{ get { return _strDNSAddresses; } }
  
		public string IPEnabled		{ get { return _strIPEnabled; } }
 
		public string IPFilterSecurityEnabled		{ get { return _strIPFilterEn; } }
 
		public string IPPortSecurityEnabled		{ get { return _strIPPortEn; } }
 
		public string IPUseZeroBroadcast		{ get { return _strUseZero; } }
 
		public string IPXEnabled		{ get { return _strIPX; } }
 
		public string ServiceName		{ get { return _strServName; } }
 
		public string TcpipNetbiosOptions		{ get { return _strTcpipNetbiosOpt; } }
 
		public string TcpNumberOfConnections		{ get { return _strTcpNumCon; } }
 
		public string WINSEnableLMHostsLookup		{ get { return _strWINSEnableLMHostsLookup; } }
 
		public string WINSPrimaryServer		{ get { return _strWINSPrimServ; } }
 
		public string WINSSecondaryServer		{ get { return _strWINSSecServ; } }
 
		public string IPAddress		{ get { return _strIPAddress; } }
 
		public string IPSubnet		{ get { return _strIPSubnet; } }
 
		public string DeviceID		{ get { return _strDevID; } }
 
		public string MACAddress		{ get { return _strMACAddress; } }
    
		public string Manufacturer		{ get { return _strMan; } }

		public string MaxSpeed		{ get { return _strMaxSpeed; } }
 
		public string Name		{ get { return _strName; } }
 
		public string NetConnectionID		{ get { return _strNetConID; } }
  
		public string NetConnectionStatus		{ get { return _strNetConStat; } }
  
		public string Speed		{ get { return _strSpeed; } }
  
		public string Status		{ get { return _strStatus; } }
    #endregion properties


		//
		//	class contructor and destructor
		//
		public  InventoryInfo_NetworkAdapter()
		{
		}
		~ InventoryInfo_NetworkAdapter()
		{		
		}




		//####################################################################################################
		//#	GENERIC INVENTORY
		//####################################################################################################
		public override void SetSingleInfo(string s, string val)
		{
			// Uppercasing makes the incoming key case-insensitive, and each test compares it with
			// an enum member name via ToString. Every test is a separate if rather than else-if,
			// so all of them run and an unknown key changes nothing. A null key throws here before
			// any field is touched.
			s = s.ToUpper();
			
			// Behandlung einzelner Inventory-Objekte
			if (s == EInventoryItem_NETWORKADAPTER.AVAILABILITY.ToString())
			{
				_strAvailability = val;
			}
			if (s == EInventoryItem_NETWORKADAPTER.CAPTION.ToString())
			{
				_strCaption = val;
			}

			if (s == EInventoryItem_NETWORKADAPTER.DATABASEPATH.ToString())
			{
				_strDatabasePath = val;
			}

			// Assignment replaces any gateway list built so far, whereas the DEFAULTIPGATEWAYS
			// branch below appends; a DEFAULTGATEWAY call after some appends discards the earlier
			// gateways.
			if (s == EInventoryItem_NETWORKADAPTER.DEFAULTGATEWAY.ToString())
			{
				_strDefIPGateways = val;
			}
			
			// This literal is the uppercased form of the DefaultIPGateways element name that
			// CollectInfo writes, so that spelling also lands in the gateway field.
			if (s == "DEFAULTIPGATEWAYS")
			{
				// The comma goes in only when something is already stored, so values a then b give
				// "a,b" and a single value gets no leading comma.
				if (_strDefIPGateways != string.Empty) _strDefIPGateways += ",";
				_strDefIPGateways += val;
			}

			if (s == EInventoryItem_NETWORKADAPTER.DESCRIPTION.ToString())
			{
				_strDesc = val;
			}

			if (s == EInventoryItem_NETWORKADAPTER.DEVICEID.ToString())
			{
				_strDevID = val;
			}
			if (s == EInventoryItem_NETWORKADAPTER.DHCPENABLED.ToString())
			{
				_strDHCPEnabled = val;
			}
			if (s == EInventoryItem_NETWORKADAPTER.DHCPLEASEEXPIRES.ToString())
			{
				_strDHCPLeaseExpires = val;
			}
			if (s == EInventoryItem_NETWORKADAPTER.DHCPLEASEOBTAINED.ToString())
			{
				_strDHCPLeaseObtained = val;
			}
			if (s == EInventoryItem_NETWORKADAPTER.DHCPSERVER.ToString())
			{
				_strDHCPServer = val;
			}
			if (s == EInventoryItem_NETWORKADAPTER.DNSDOMAIN.ToString())
			{
				_strDNSDomain = val;
			}
			if (s == EInventoryItem_NETWORKADAPTER.DNSENABLEDFORWINSRESOLUTION.ToString())
			{
				_strDNSEnabledForWINSResolution = val;
			}
			if (s == EInventoryItem_NETWORKADAPTER.DNSHOSTNAME.ToString())
			{
				_strDNSHostName = val;
			}
			if (s == EInventoryItem_NETWORKADAPTER.DNSADDRESSES.ToString())
			{
				// Same joining rule as the gateways; repeated calls with the same value add
				// duplicate entries, since nothing checks for them.
				if (_strDNSAddresses != string.Empty) _strDNSAddresses += ",";
				_strDNSAddresses += val;
			}

			// Both the enum name and the IPAddresses container name from CollectInfo land here.
			// Once the field holds a value, later values are ignored; an empty value leaves the
			// field empty, so the next call can still fill it.
			if ((s == EInventoryItem_NETWORKADAPTER.IPADDRESS.ToString()) || (s == "IPADDRESSES"))
			{// only take the first entry - there may exist two entries
				if (_strIPAddress == "")
					_strIPAddress = val;
			}
			if (s == EInventoryItem_NETWORKADAPTER.IPENABLED.ToString())
			{
				_strIPEnabled = val;
			}
			// IPFILTERSECURITYENABLED is the uppercased element name written by CollectInfo,
			// accepted alongside the enum name.
			if ((s == EInventoryItem_NETWORKADAPTER.IPFILTERENABLED.ToString()) || (s == "IPFILTERSECURITYENABLED"))
			{
				_strIPFilterEn = val;
			}
			if (s == EInventoryItem_NETWORKADAPTER.IPPORTENABLED.ToString())
			{
				_strIPPortEn = val;
			}
			
			// Same first-value rule as the IP address, with IPSUBNETMASKS matching the container
			// element CollectInfo writes.
			if ((s == EInventoryItem_NETWORKADAPTER.IPSUBNET.ToString()) || (s == "IPSUBNETMASKS"))
			{// only take the first entry - there may exist two entries
				if (_strIPSubnet == "")
					_strIPSubnet = val;
			}
			if (s == EInventoryItem_NETWORKADAPTER.IPXENABLED.ToString())
			{
				_strIPX = val;
			}
			if (s == EInventoryItem_NETWORKADAPTER.MACADDRESS.ToString())
			{
				_strMACAddress = val;
			}
			if (s == EInventoryItem_NETWORKADAPTER.MANUFACTURER.ToString())
			{
				_strMan = val;
			}
			if (s == EInventoryItem_NETWORKADAPTER.MAXSPEED.ToString())
			{
				_strMaxSpeed = val;
			}
			if (s == EInventoryItem_NETWORKADAPTER.NAME.ToString())
			{
				_strName = val;
			}
			// NETCONNECTIONID here and NETCONNECTIONSTATUS below are the uppercased element names
			// CollectInfo writes, so either spelling fills the same field.
			if ((s == EInventoryItem_NETWORKADAPTER.NETCONID.ToString()) || (s == "NETCONNECTIONID"))
			{
				_strNetConID = val;
			}
 			if ((s == EInventoryItem_NETWORKADAPTER.NETCONSTATUS.ToString()) || (s == "NETCONNECTIONSTATUS"))
			{
				_strNetConStat = val;
			}
   			if (s == EInventoryItem_NETWORKADAPTER.SERVICENAME.ToString())
			{
				_strServName = val;
			}
   			if (s == EInventoryItem_NETWORKADAPTER.SPEED.ToString())
			{
				_strSpeed = val;
			}
   			if (s == EInventoryItem_NETWORKADAPTER.STATUS.ToString())
			{
				_strStatus = val;
			}
   			// TCPIPNETBIOSOPTIONS, the plural element name from CollectInfo, is accepted next to
   			// the enum name.
   			if ((s == EInventoryItem_NETWORKADAPTER.TCPIPNETBIOSOPTION.ToString()) || (s == "TCPIPNETBIOSOPTIONS"))
			{
				_strTcpipNetbiosOpt = val;
			}
   			if (s == EInventoryItem_NETWORKADAPTER.TCPNUMBEROFCONNECTIONS.ToString())
			{
				_strTcpNumCon = val;
			}
   			// ADAPTERTYPE is the uppercased AdapterType element name, so it fills the same field
   			// as the enum name.
   			if ((s == EInventoryItem_NETWORKADAPTER.TYPE.ToString()) || (s == "ADAPTERTYPE"))
			{
				_strType = val;
			}
   			if (s == EInventoryItem_NETWORKADAPTER.USEZEROCONFIGURATION.ToString())
			{
				// The value lands in the field read back through the IPUseZeroBroadcast property.
				_strUseZero = val;
			}
			// WINSENABLELMHOSTSLOOKUP matches the element name CollectInfo writes, alongside the
			// enum name.
			if ((s == EInventoryItem_NETWORKADAPTER.WINSENABLELMHOSTLOOKUP.ToString()) || (s == "WINSENABLELMHOSTSLOOKUP"))
			{
				_strWINSEnableLMHostsLookup = val;
			}
			if (s == EInventoryItem_NETWORKADAPTER.WINSPRIMARYSERVER.ToString())
			{
				_strWINSPrimServ = val;
			}
			if (s == EInventoryItem_NETWORKADAPTER.WINSSECONDARYSERVER.ToString())
			{
				_strWINSSecServ = val;
			}
		}
		
		
		
		
		/// <summary>
		/// Returns null when no adapter is found or when the query fails before the document
		/// exists. An exception after that point ends collection but returns the document built so
		/// far, possibly with adapters missing.
		/// </summary>
		public override XmlDocument CollectInfo()
		{
			XmlDocument retVal = null;
			XmlElement itemElement = null;
			
			try
			{
				ObjectQuery query = new ObjectQuery("select * from Win32_NetworkAdapter");
				ManagementObjectSearcher searcher = new ManagementObjectSearcher(_OMS, query);
				ManagementObjectCollection moc = searcher.Get();

				// With zero adapters retVal stays null and the loop never runs.
				if (moc.Count > 0)
				{
					retVal = new XmlDocument();
					// With two or more adapters, one ITEM root named NETWORKADAPTER holds an
					// ELEMENT per adapter named NETWORKADAPTER 1, NETWORKADAPTER 2 and so on. With
					// exactly one, that adapter's ITEM becomes the document root with no numeric
					// suffix.
					if (moc.Count > 1)
					{
						itemElement = retVal.CreateElement(EInventoryItem_Main.ITEM.ToString());
						retVal.AppendChild(itemElement);
						XMLHelper.XmlSetAttribute(retVal, itemElement, "name", EInventoryItem_WMIClass.NETWORKADAPTER.ToString());
					}

					// Count numbers adapters from 1, and jetzt stays empty in the single-adapter
					// layout, so the name attribute then gets no suffix.
					int Count = 1;
					string jetzt = "";
					XmlElement suborderItemElement = null;
					foreach (ManagementObject manObj in moc)
					{
						// itemElement is non-null only in the multi-adapter layout, so it decides
						// both the element kind and where the element is attached.
						if (itemElement != null)
						{
							suborderItemElement = retVal.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
							jetzt = " " + Count.ToString();
						}
						else
						{
							suborderItemElement = retVal.CreateElement(EInventoryItem_Main.ITEM.ToString());
						}
						XMLHelper.XmlSetAttribute(retVal, suborderItemElement, "name", EInventoryItem_WMIClass.NETWORKADAPTER.ToString() + jetzt);

						if (itemElement != null)
						{
							itemElement.AppendChild(suborderItemElement);
						}
						else
						{
							// An XmlDocument accepts only one root element; this branch runs only
							// when the query returned exactly one adapter, so it runs once.
							retVal.AppendChild(suborderItemElement);
						}

						#region einzelne Objekte der Inventory


						// Each property has its own try, so a NullReferenceException on one value
						// skips only that element and the rest of the adapter is still written.
						try
						{
							if (manObj["AdapterType"] != null)
							{
								XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "AdapterType", manObj["AdapterType"].ToString(), "name", "Adapter type");
							}
						}
						catch(System.NullReferenceException){}

						try
						{
							if (manObj["Availability"] != null)
							{
								// Unboxing to ushort needs the WMI value to be exactly that type;
								// an invalid cast is not caught here and reaches the outer
								// handler, which stops collection for all remaining adapters.
								ushort Availability = (ushort) manObj["Availability"];
								XMLHelper.XmlCreateChildTextNode(retVal, suborderItemElement, "Availability", WMICodeTranslator.TranslateAvailability(Availability));
							}
						}
						catch(System.NullReferenceException){}
						
						try
						{
							if (manObj["Caption"] != null)
							{
								XMLHelper.XmlCreateChildTextNode(retVal, suborderItemElement, "Caption", manObj["Caption"].ToString());
							}
						}
						catch(System.NullReferenceException){}
					
						// Adapter and configuration rows are joined by Index. This line sits
						// outside any inner try, so a null Index ends the whole collection through
						// the outer handler.
						ObjectQuery			query2	= new ObjectQuery("select * from Win32_NetworkAdapterConfiguration where Index=" + manObj["Index"].ToString());
						ManagementObjectSearcher search = new ManagementObjectSearcher(_OMS, query2);
						// Every configuration row returned appends its elements to the same
						// adapter node, so more than one row would repeat element names there.
						foreach( ManagementObject results in search.Get())
						{
							try
							{
								try
								{
									// This block and a few below also swallow ManagementException;
									// the rest catch only NullReferenceException.
									if (results["DatabasePath"] != null)
									{
										XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "DatabasePath", results["DatabasePath"].ToString(), "name", "Path to standard Internet database files");
									}
								}
								catch(System.NullReferenceException){}
								catch (ManagementException){}
						
								try
								{
									if (results["DefaultIPGateway"] != null)
									{
										// The cast expects a string array. Entries get 1-based
										// suffixes: two gateways yield DefaultIPGateway_1 and
										// DefaultIPGateway_2 under DefaultIPGateways, and an empty
										// array writes no container at all.
										string[] arrGateways = (string[])results["DefaultIPGateway"];
										if (arrGateways.GetLength(0) > 0)
										{
											XmlElement gatewayElement  = XMLHelper.XmlCreateChildNodeWithAttribute(retVal, suborderItemElement, "DefaultIPGateways", "name", "Default IP gateways");
											int Count2 = 1;
											foreach (string strGateway in arrGateways)
											{
												XMLHelper.XmlCreateChildTextNode(retVal, gatewayElement, "DefaultIPGateway_" + Count2.ToString(), strGateway);
												Count2++;
											}
										}
									}
								}
								catch(System.NullReferenceException){}
								catch (ManagementException){}
						
								try
								{
									if (results["Description"] != null)
									{
										XMLHelper.XmlCreateChildTextNode(retVal, suborderItemElement, "Description", results["Description"].ToString());
									}
								}
								catch(System.NullReferenceException){}

								try
								{
									if (results["DHCPEnabled"] != null)
									{
										XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "DHCPEnabled", results["DHCPEnabled"].ToString(), "name", "DHCP enabled");
									}
								}
								catch(System.NullReferenceException){}										
								catch (ManagementException){}
					
								try
								{
									if (results["DHCPLeaseExpires"] != null)
									{
										// TranslateDate receives the raw WMI text, and whatever it
										// returns is written as the element text; the
										// lease-obtained block below works the same way.
										XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "DHCPLeaseExpires", WMICodeTranslator.TranslateDate(results["DHCPLeaseExpires"].ToString()), "name", "DHCP lease expires");
									}
								}
								catch(System.NullReferenceException){}

								try
								{
									if (results["DHCPLeaseObtained"] != null)
									{
										XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "DHCPLeaseObtained", WMICodeTranslator.TranslateDate(results["DHCPLeaseObtained"].ToString()), "name", "DHCP lease obtained");
									}
								}
								catch(System.NullReferenceException){}

								try
								{
									if (results["DHCPServer"] != null)
									{
										XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "DHCPServer", results["DHCPServer"].ToString(), "name", "DHCP server");
									}
								}
								catch(System.NullReferenceException){}
						
								try
								{
									if (results["DNSDomain"] != null)
									{
										XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "DNSDomain", results["DNSDomain"].ToString(), "name", "DHCP domain");
									}
								}
								catch(System.NullReferenceException){}

								try
								{
									if (results["DNSEnabledForWINSResolution"] != null)
									{
										XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "DNSEnabledForWINSResolution", results["DNSEnabledForWINSResolution"].ToString(), "name", "DNS enabled for WINS resolution");
									}
								}
								catch(System.NullReferenceException){}

								try
								{
									if (results["DNSHostName"] != null)
									{
										XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "DNSHostName", results["DNSHostName"].ToString(), "name", "DNS host name");
									}
								}
								catch(System.NullReferenceException){}

								try
								{
									if (results["DNSServerSearchOrder"] != null)
									{
										// Unlike the other blocks, this one catches every
										// exception type and logs it, so any failure reading DNS
										// servers still lets the remaining configuration
										// properties be written.
										string[] arrDNS = (string[])results["DNSServerSearchOrder"];
										if (arrDNS.GetLength(0) > 0)
										{
											XmlElement DNSElement = XMLHelper.XmlCreateChildNodeWithAttribute(retVal, suborderItemElement, "DNSAddresses", "name", "DNS addresses");
											int Count3 = 1;
											foreach (string strDNSAddress in arrDNS)
											{
												XMLHelper.XmlCreateChildTextNode(retVal, DNSElement, "DNSAddress_" + Count3.ToString(), strDNSAddress);
												Count3++;
											}
										}
									}
								}
								catch(Exception ex)
								{
									Log.Error("Could not retrieve DNS addresses", ex);
								}
						
								try
								{
									if (results["IPEnabled"] != null)
									{
										XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "IPEnabled", results["IPEnabled"].ToString(), "name", "IP enabled");
									}
								}
								catch(System.NullReferenceException){}

								try
								{
									if (results["IPFilterSecurityEnabled"] != null)
									{
										XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "IPFilterSecurityEnabled", results["IPFilterSecurityEnabled"].ToString(), "name", "IP packet filtering enabled");
									}
								}
								catch(System.NullReferenceException){}

								try
								{
									if (results["IPPortSecurityEnabled"] != null)
									{
										XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "IPPortSecurityEnabled", results["IPPortSecurityEnabled"].ToString(), "name", "IP port security enabled");
									}
								}
								catch(System.NullReferenceException){}
						
								try
								{
									if (results["IPUseZeroBroadcast"] != null)
									{
										XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "IPUseZeroBroadcast", results["IPUseZeroBroadcast"].ToString(), "name", "IP uses zero broadcast");
									}
								}
								catch(System.NullReferenceException){}
						
								try
								{
									if (results["IPXEnabled"] != null)
									{
										// When IPX is enabled, the address is written before the
										// flag; if that address is null, the resulting
										// NullReferenceException also skips the IPXEnabled
										// element.
										if ((bool) results["IPXEnabled"])
										{
											XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "IPXAddress", results["IPXAddress"].ToString(), "name", "IPX address");
										}
										XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "IPXEnabled", results["IPXEnabled"].ToString(), "name", "IPX enabled");								
									}
								}
								catch(System.NullReferenceException){}

								try
								{
									// An empty service name is treated like a missing one and
									// produces no element.
									if (results["ServiceName"] != null && results["ServiceName"].ToString() != "")
									{
										XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "ServiceName", results["ServiceName"].ToString(), "name", "Service name of the network adapter");
									}
								}
								catch(System.NullReferenceException){}

 								try
								{
									if (results["TcpipNetbiosOptions"] != null)
									{
										XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "TcpipNetbiosOptions", results["TcpipNetbiosOptions"].ToString(), "name", "NetBIOS over TCP/IP");
									}
								}
								catch(System.NullReferenceException){}

								try
								{
									if (results["TcpNumConnections"] != null)
									{
										XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "TcpNumConnections", results["TcpNumConnections"].ToString(), "name", "Maximum Number of connections");
									}
								}
								catch(System.NullReferenceException){}

								try
								{
									if (results["WINSEnableLMHostsLookup"] != null)
									{
										XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "WINSEnableLMHostsLookup", results["WINSEnableLMHostsLookup"].ToString(), "name", "Local lookup files are used for WINS resoluton");
									}
								}
								catch(System.NullReferenceException){}


								try
								{
									// The lookup file path is written only when the lookup flag is
									// true and a path is present; the flag is read again here,
									// apart from the block above.
									if (results["WINSEnableLMHostsLookup"] != null && (bool) results["WINSEnableLMHostsLookup"] && results["WINSHostLookupFile"] != null)
									{
										XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "WINSHostLookupFile", results["WINSHostLookupFile"].ToString(), "name", "Lookup file path");
									}
								}
								catch(System.NullReferenceException){}
								
								try
								{
									if (results["WINSPrimaryServer"] != null)
									{
										XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "WINSPrimaryServer", results["WINSPrimaryServer"].ToString(), "name", "WINS primary server");
									}
								}
								catch(System.NullReferenceException){}

								try
								{
									if (results["WINSSecondaryServer"] != null)
									{
										XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "WINSSecondaryServer", results["WINSSecondaryServer"].ToString(), "name", "WINS secondary server");
									}
								}
								catch(System.NullReferenceException){}

								try
								{
									if (results["IPAddress"] != null)
									{
										// Each address becomes its own child with a 1-based
										// suffix, so two addresses give Ip1 and Ip2, with name
										// attributes IP Address 1 and IP Address 2, inside
										// IPAddresses.
										string[] arrIPAddresses = (string[])results["IPAddress"];
										if (arrIPAddresses.GetLength(0) > 0)
										{
											XmlElement IPAddressElement = XMLHelper.XmlCreateChildNodeWithAttribute(retVal, suborderItemElement, "IPAddresses", "name", "IP addresses:");
											int Count2 = 1;
											foreach (string strIPAddress in arrIPAddresses)
											{
												XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, IPAddressElement, "Ip" + Count2.ToString(), strIPAddress, "name", "IP Address " + Count2.ToString());
												Count2++;
											}
										}
									}
								}
								catch(System.NullReferenceException){}

								try
								{
									if (results["IPSubnet"] != null)
									{
										// Masks follow the same numbering as addresses: Mask1,
										// Mask2 and so on under IPSubnetMasks.
										string[] arrIPSubnets = (string[])results["IPSubnet"];
										if (arrIPSubnets.GetLength(0) > 0)
										{
											XmlElement IPSubnetElement = XMLHelper.XmlCreateChildNodeWithAttribute(retVal, suborderItemElement, "IPSubnetMasks", "name", "IP subnet masks:");
											int Count2 = 1;
											foreach (string strIPSubnet in arrIPSubnets)
											{
												XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, IPSubnetElement, "Mask" + Count2.ToString(), strIPSubnet, "name", "Subnet mask " + Count2.ToString());
												Count2++;
											}
										}
									}
								}
								catch(System.NullReferenceException){}
							}
							catch(System.NullReferenceException){}
						}

						// These adapter properties are written after all configuration elements,
						// so within one adapter node the order is adapter, configuration, then
						// adapter again.
						try
						{
							if (manObj["DeviceID"] != null)
							{
								XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "DeviceID", manObj["DeviceID"].ToString(), "name", "Device ID");
							}
						}
						catch(System.NullReferenceException){}

						try
						{
							if (manObj["MACAddress"] != null)
							{
								XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "MACAddress", manObj["MACAddress"].ToString(), "name", "MAC address");
							}
						}
						catch(System.NullReferenceException){}
						
						try
						{
							if (manObj["Manufacturer"] != null)
							{
								XMLHelper.XmlCreateChildTextNode(retVal, suborderItemElement, "Manufacturer", manObj["Manufacturer"].ToString());
							}
						}
						catch(System.NullReferenceException){}


						try
						{
							if (manObj["MaxSpeed"] != null)
							{
								// MaxSpeed and Speed below are written as the raw WMI text,
								// without translation.
								XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "MaxSpeed", manObj["MaxSpeed"].ToString(), "name", "Maximum transfer speed, bits per second");
							}
						}
						catch(System.NullReferenceException){}
						
						try
						{
							if (manObj["Name"] != null)
							{
								XMLHelper.XmlCreateChildTextNode(retVal, suborderItemElement, "Name", manObj["Name"].ToString());
							}
						}
						catch(System.NullReferenceException){}

						try
						{
							if (manObj["NetConnectionID"] != null)
							{
								XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "NetConnectionID", manObj["NetConnectionID"].ToString(), "name", "Name of network connection");
							}
						}
						catch(System.NullReferenceException){}

						try
						{
							if (manObj["NetConnectionStatus"] != null)
							{
								// The status code is unboxed as ushort like Availability, and the
								// text returned by TranslateNetConnectionStatus is stored instead
								// of the number.
								ushort NetConnectionStatus = (ushort) manObj["NetConnectionStatus"];
								XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "NetConnectionStatus", WMICodeTranslator.TranslateNetConnectionStatus(NetConnectionStatus), "name", "Status of the network connection");
							}
						}
						catch(System.NullReferenceException){}

						try
						{
							if (manObj["Speed"] != null)
							{
								XMLHelper.XmlCreateChildTextNodeWithAttribute(retVal, suborderItemElement, "Speed", manObj["Speed"].ToString(), "name", "Current transfer speed, bits per second");
							}
						}
						catch(System.NullReferenceException){}

						try
						{
							if (manObj["Status"] != null)
							{
								XMLHelper.XmlCreateChildTextNode(retVal, suborderItemElement, "Status", manObj["Status"].ToString());
							}
						}
						catch(System.NullReferenceException){}

			
						#endregion einzelne Objekte der Inventory
						// Incremented for every adapter, though its value appears in names only in
						// the multi-adapter layout.
						Count++;
					}
				}
			}
			catch (Exception)
			{
			}
			// Reached both after normal completion and after a swallowed exception, so callers get
			// null, a partial document or a complete one, with no sign of which.
			return retVal;
		}
		
		
	}
}
