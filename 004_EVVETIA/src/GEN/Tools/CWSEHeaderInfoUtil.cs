using System;

namespace EVVETIA.GEN.Tools
{
	[Serializable]
	public class CWSEHeaderInfoUtil
	{		
		public CWSEHeaderInfoUtil()
		{
			Init();
		}
		
		public void Init()
		{
			m_WSEOutboundFrom = string.Empty;
			m_WSEOutboundReplyTo = string.Empty;
			m_WSEOutboundEndpointRefDest = string.Empty;
			m_WSEOutboundSecurityExpiry = 5;//default
			m_WSEInboundFrom = string.Empty;
			m_WSEInboundReplyTo = string.Empty;
			m_WSEInboundEndpointRefDest = string.Empty;
			m_WSEInboundSecurityExpiry = 5;//default
		}

		//from App.config
		public bool LoadFromConfigFile()
		{
			bool bSuccessOutbound = false;
			bool bSuccessInbound = false;
			bool bSuccess = false;
			//can add Inbound (client) other items plus certificates.  Client sign Inbound message
			//and eplex server (Outbound messages is sent to the same client) .  So Inbound is not really
			//regarded as inbound per say but identification with Outbound.
			
			bSuccess = bSuccessOutbound = LoadOutboundInfo();
			if (bSuccessOutbound)
			{
				//not mandatory to get to work, Client does not have to read Inbound Info yet
				bSuccess = bSuccessInbound = LoadInboundInfo();
			}

			return bSuccess;
		}

		//from App.config
		private bool LoadOutboundInfo()
		{
			bool bSuccess = false;

			try
			{
				if (System.Configuration.ConfigurationManager.AppSettings["WSEOutboundFrom"] != null
					&& (!System.Configuration.ConfigurationManager.AppSettings["WSEOutboundFrom"].ToString().Equals(string.Empty)))
				{
					m_WSEOutboundFrom = System.Configuration.ConfigurationManager.AppSettings["WSEOutboundFrom"].ToString();
					if (System.Configuration.ConfigurationManager.AppSettings["WSEOutboundReplyTo"] != null
						&& (!System.Configuration.ConfigurationManager.AppSettings["WSEOutboundReplyTo"].ToString().Equals(string.Empty)))
					{
						m_WSEOutboundReplyTo = System.Configuration.ConfigurationManager.AppSettings["WSEOutboundReplyTo"].ToString();
						if (System.Configuration.ConfigurationManager.AppSettings["WSEOutboundEndpointRefDest"] != null
							&& (!System.Configuration.ConfigurationManager.AppSettings["WSEOutboundEndpointRefDest"].ToString().Equals(string.Empty)))
						{
							m_WSEOutboundEndpointRefDest = System.Configuration.ConfigurationManager.AppSettings["WSEOutboundEndpointRefDest"].ToString();
							if (System.Configuration.ConfigurationManager.AppSettings["WSEOutboundSecurityExpiry"] != null
								&& (!System.Configuration.ConfigurationManager.AppSettings["WSEOutboundSecurityExpiry"].ToString().Equals(string.Empty)))
							{
								m_WSEOutboundSecurityExpiry = Convert.ToInt16(System.Configuration.ConfigurationManager.AppSettings["WSEOutboundSecurityExpiry"].ToString());
								bSuccess = true;
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return bSuccess;
		}

		//from App.config
		private bool LoadInboundInfo()
		{
			bool bSuccess = false;

			try
			{
				//This part can be left empty until time when we may want to be able to
				//identify nature of message received from a WS Server.
				//How would WS Server know and vice-versa.
				bSuccess = true;
			}
			catch (Exception ex)
			{
				throw ex;
			}

			return bSuccess;
		}

		public string WSEOutboundFrom
		{
			get { return m_WSEOutboundFrom; }
		}

		public string WSEOutboundReplyTo
		{
			get { return m_WSEOutboundReplyTo; }
		}

		public string WSEOutboundEndpointRefDest
		{
			get { return m_WSEOutboundEndpointRefDest; }
		}

		public int WSEOutboundSecurityExpiry
		{
			get { return m_WSEOutboundSecurityExpiry; }
		}

		public string WSEInboundFrom
		{
			get { return m_WSEInboundFrom; }
		}

		public string WSEInboundReplyTo
		{
			get { return m_WSEInboundReplyTo; }
		}

		public string WSEInboundEndpointRefDest
		{
			get { return m_WSEInboundEndpointRefDest; }
		}

		public int WSEInboundSecurityExpiry
		{
			get { return m_WSEInboundSecurityExpiry; }
		}

		private string m_WSEOutboundFrom;
		private string m_WSEOutboundReplyTo;
		private string m_WSEOutboundEndpointRefDest;
		private int m_WSEOutboundSecurityExpiry;
		private string m_WSEInboundFrom;
		private string m_WSEInboundReplyTo;
		private string m_WSEInboundEndpointRefDest;
		private int m_WSEInboundSecurityExpiry;
	}
}
