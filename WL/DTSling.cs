using WDAPIVariant;
using System.Runtime.InteropServices;

namespace WL
{
    [ComVisibleAttribute(false)]
    public	class	DTSling	:	WDClasse
    {
    	protected internal new static  int m_nIdentifier=-1;
    	static DTSling()
    	{
    		m_nIdentifier = CClasseWDL.nInitWDL("", "DTSling.WDL", 0, 9);
    	}

    	protected internal	CClasseWDL	m_clClasseWDL=new CClasseWDL();

    	protected internal DTSling(CClasseWDL clWDL)
    	{
    	}

    	public DTSling()
    	{
    		CClasseWDL.PrepareAppel();
    		m_clClasseWDL.AlloueInstance(m_nIdentifier, "DTSling");
    	}

    	/// <summary>
    	/// Métho:CoName
    	/// </summary>
    	public string CoName()
    	{
    		CClasseWDL.PrepareAppel();
    		return System.Convert.ToString(m_clClasseWDL.AppelMethodeInstance("CoName",0));
    	}

    	/// <summary>
    	/// Métho:Branding
    	/// </summary>
    	public string Branding()
    	{
    		CClasseWDL.PrepareAppel();
    		return System.Convert.ToString(m_clClasseWDL.AppelMethodeInstance("Branding",0));
    	}

    	/// <summary>
    	/// Métho:SetDTWindow
    	/// </summary>
    	/// <param name="nValue">de type entier</param>
    	public void SetDTWindow(int nValue)
    	{
    		CClasseWDL.PrepareAppel();
    		CClasseWDL.AddParam(nValue);
    		m_clClasseWDL.AppelMethodeInstance("SetDTWindow",0);
    	}

    	/// <summary>
    	/// Métho:LogSaveTo
    	/// </summary>
    	/// <param name="bValue">de type booléen</param>
    	public void LogSaveTo(bool bValue)
    	{
    		CClasseWDL.PrepareAppel();
    		CClasseWDL.AddParam(bValue);
    		m_clClasseWDL.AppelMethodeInstance("LogSaveTo",0);
    	}

    	/// <summary>
    	/// Métho:UseDTDocs
    	/// </summary>
    	/// <param name="bValue">de type booléen</param>
    	public void UseDTDocs(bool bValue)
    	{
    		CClasseWDL.PrepareAppel();
    		CClasseWDL.AddParam(bValue);
    		m_clClasseWDL.AppelMethodeInstance("UseDTDocs",0);
    	}

    	/// <summary>
    	/// Métho:FromApplication
    	/// </summary>
    	/// <param name="sValue">de type chaîne</param>
    	public void FromApplication(string sValue)
    	{
    		CClasseWDL.PrepareAppel();
    		CClasseWDL.AddParam(sValue);
    		m_clClasseWDL.AppelMethodeInstance("FromApplication",0);
    	}

    	/// <summary>
    	/// Métho:SetCheckSender
    	/// </summary>
    	/// <param name="bValue">de type booléen</param>
    	public void SetCheckSender(bool bValue)
    	{
    		CClasseWDL.PrepareAppel();
    		CClasseWDL.AddParam(bValue);
    		m_clClasseWDL.AppelMethodeInstance("SetCheckSender",0);
    	}

    	/// <summary>
    	/// Métho:SetFocusOnLordalia
    	/// </summary>
    	/// <param name="bValue">de type booléen</param>
    	public void SetFocusOnLordalia(bool bValue)
    	{
    		CClasseWDL.PrepareAppel();
    		CClasseWDL.AddParam(bValue);
    		m_clClasseWDL.AppelMethodeInstance("SetFocusOnLordalia",0);
    	}

    	/// <summary>
    	/// Métho:GetFocusOnLordalia
    	/// </summary>
    	public bool GetFocusOnLordalia()
    	{
    		CClasseWDL.PrepareAppel();
    		return System.Convert.ToBoolean(m_clClasseWDL.AppelMethodeInstance("GetFocusOnLordalia",0));
    	}

    	/// <summary>
    	/// Métho:ClearMessages
    	/// </summary>
    	public void ClearMessages()
    	{
    		CClasseWDL.PrepareAppel();
    		m_clClasseWDL.AppelMethodeInstance("ClearMessages",0);
    	}

    	/// <summary>
    	/// Métho:AddDocFile
    	/// </summary>
    	/// <param name="sFile">de type chaîne</param>
    	public bool AddDocFile(string sFile)
    	{
    		CClasseWDL.PrepareAppel();
    		CClasseWDL.AddParam(sFile);
    		return System.Convert.ToBoolean(m_clClasseWDL.AppelMethodeInstance("AddDocFile",0));
    	}

    	/// <summary>
    	/// Métho:AddMsgFile
    	/// </summary>
    	/// <param name="sMsgFile">de type chaîne</param>
    	/// <param name="sHtmlFile">de type chaîne</param>
    	/// <param name="sSender">de type chaîne</param>
    	/// <param name="sRecipients">de type chaîne</param>
    	/// <param name="sKey">de type chaîne</param>
    	/// <param name="sSubject">de type chaîne</param>
    	/// <param name="sBody">de type chaîne</param>
    	public bool AddMsgFile(string sMsgFile, string sHtmlFile, string sSender, string sRecipients, string sKey, string sSubject, string sBody)
    	{
    		CClasseWDL.PrepareAppel();
    		CClasseWDL.AddParam(sMsgFile);
    		CClasseWDL.AddParam(sHtmlFile);
    		CClasseWDL.AddParam(sSender);
    		CClasseWDL.AddParam(sRecipients);
    		CClasseWDL.AddParam(sKey);
    		CClasseWDL.AddParam(sSubject);
    		CClasseWDL.AddParam(sBody);
    		return System.Convert.ToBoolean(m_clClasseWDL.AppelMethodeInstance("AddMsgFile",0));
    	}

    	/// <summary>
    	/// Métho:AddAttachment
    	/// </summary>
    	/// <param name="sName">de type chaîne</param>
    	/// <param name="sText">de type chaîne</param>
    	public bool AddAttachment(string sName, string sText)
    	{
    		CClasseWDL.PrepareAppel();
    		CClasseWDL.AddParam(sName);
    		CClasseWDL.AddParam(sText);
    		return System.Convert.ToBoolean(m_clClasseWDL.AppelMethodeInstance("AddAttachment",0));
    	}

    	/// <summary>
    	/// Métho:DoDTSling
    	/// </summary>
    	/// <param name="bSentItems">de type booléen</param>
    	/// <param name="nPreselected">de type entier</param>
    	public bool DoDTSling(bool bSentItems, int nPreselected)
    	{
    		CClasseWDL.PrepareAppel();
    		CClasseWDL.AddParam(bSentItems);
    		CClasseWDL.AddParam(nPreselected);
    		return System.Convert.ToBoolean(m_clClasseWDL.AppelMethodeInstance("DoDTSling",0));
    	}

    	/// <summary>
    	/// Métho:GetFDOCID
    	/// </summary>
    	/// <param name="nItem">de type entier</param>
    	public int GetFDOCID(int nItem)
    	{
    		CClasseWDL.PrepareAppel();
    		CClasseWDL.AddParam(nItem);
    		return System.Convert.ToInt32(m_clClasseWDL.AppelMethodeInstance("GetFDOCID",0));
    	}

    	/// <summary>
    	/// Métho:GetFid
    	/// </summary>
    	public int GetFid()
    	{
    		CClasseWDL.PrepareAppel();
    		return System.Convert.ToInt32(m_clClasseWDL.AppelMethodeInstance("GetFid",0));
    	}

    	/// <summary>
    	/// Métho:GetFil
    	/// </summary>
    	public string GetFil()
    	{
    		CClasseWDL.PrepareAppel();
    		return System.Convert.ToString(m_clClasseWDL.AppelMethodeInstance("GetFil",0));
    	}

    	/// <summary>
    	/// Métho:Cancelled
    	/// </summary>
    	public bool Cancelled()
    	{
    		CClasseWDL.PrepareAppel();
    		return System.Convert.ToBoolean(m_clClasseWDL.AppelMethodeInstance("Cancelled",0));
    	}

    	/// <summary>
    	/// Métho:DisConnect
    	/// </summary>
    	public void DisConnect()
    	{
    		CClasseWDL.PrepareAppel();
    		m_clClasseWDL.AppelMethodeInstance("DisConnect",0);
    	}
    }


}
