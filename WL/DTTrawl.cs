using WDAPIVariant;
using System.Runtime.InteropServices;

namespace WL
{
    [ComVisibleAttribute(false)]
    public	class	DTTrawl	:	WDClasse
    {
    	protected internal new static  int m_nIdentifier=-1;
    	static DTTrawl()
    	{
    		m_nIdentifier = CClasseWDL.nInitWDL("", "DTSling.WDL", 0, 9);
    	}

    	protected internal	CClasseWDL	m_clClasseWDL=new CClasseWDL();

    	protected internal DTTrawl(CClasseWDL clWDL)
    	{
    	}

    	public DTTrawl()
    	{
    		CClasseWDL.PrepareAppel();
    		m_clClasseWDL.AlloueInstance(m_nIdentifier, "DTTrawl");
    	}

    	/// <summary>
    	/// Métho:DTTrawlInit
    	/// </summary>
    	public bool DTTrawlInit()
    	{
    		CClasseWDL.PrepareAppel();
    		return System.Convert.ToBoolean(m_clClasseWDL.AppelMethodeInstance("DTTrawlInit",0));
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
    	/// Métho:SetStep
    	/// </summary>
    	/// <param name="nStep">de type entier</param>
    	/// <param name="nCount">de type entier</param>
    	/// <param name="bSilent">de type booléen</param>
    	/// <param name="bNoInput">de type booléen</param>
    	public void SetStep(int nStep, int nCount, bool bSilent, bool bNoInput)
    	{
    		CClasseWDL.PrepareAppel();
    		CClasseWDL.AddParam(nStep);
    		CClasseWDL.AddParam(nCount);
    		CClasseWDL.AddParam(bSilent);
    		CClasseWDL.AddParam(bNoInput);
    		m_clClasseWDL.AppelMethodeInstance("SetStep",0);
    	}

    	/// <summary>
    	/// Métho:SetStepValue
    	/// </summary>
    	/// <param name="nStep">de type entier</param>
    	/// <param name="nValue">de type entier</param>
    	public void SetStepValue(int nStep, int nValue)
    	{
    		CClasseWDL.PrepareAppel();
    		CClasseWDL.AddParam(nStep);
    		CClasseWDL.AddParam(nValue);
    		m_clClasseWDL.AppelMethodeInstance("SetStepValue",0);
    	}

    	/// <summary>
    	/// Métho:AddMsg
    	/// </summary>
    	/// <param name="sEntryID">de type chaîne</param>
    	/// <param name="sDescription">de type chaîne</param>
    	/// <param name="sKey">de type chaîne</param>
    	public void AddMsg(string sEntryID, string sDescription, string sKey)
    	{
    		CClasseWDL.PrepareAppel();
    		CClasseWDL.AddParam(sEntryID);
    		CClasseWDL.AddParam(sDescription);
    		CClasseWDL.AddParam(sKey);
    		m_clClasseWDL.AppelMethodeInstance("AddMsg",0);
    	}

    	/// <summary>
    	/// Métho:MSGCount
    	/// </summary>
    	public int MSGCount()
    	{
    		CClasseWDL.PrepareAppel();
    		return System.Convert.ToInt32(m_clClasseWDL.AppelMethodeInstance("MSGCount",0));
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
    	/// Métho:GetFID
    	/// </summary>
    	/// <param name="nItem">de type entier</param>
    	public int GetFID(int nItem)
    	{
    		CClasseWDL.PrepareAppel();
    		CClasseWDL.AddParam(nItem);
    		return System.Convert.ToInt32(m_clClasseWDL.AppelMethodeInstance("GetFID",0));
    	}

    	/// <summary>
    	/// Métho:GetFIL
    	/// </summary>
    	/// <param name="nItem">de type entier</param>
    	public string GetFIL(int nItem)
    	{
    		CClasseWDL.PrepareAppel();
    		CClasseWDL.AddParam(nItem);
    		return System.Convert.ToString(m_clClasseWDL.AppelMethodeInstance("GetFIL",0));
    	}

    	/// <summary>
    	/// Métho:GetMSG
    	/// </summary>
    	/// <param name="nItem">de type entier</param>
    	public string GetMSG(int nItem)
    	{
    		CClasseWDL.PrepareAppel();
    		CClasseWDL.AddParam(nItem);
    		return System.Convert.ToString(m_clClasseWDL.AppelMethodeInstance("GetMSG",0));
    	}

    	/// <summary>
    	/// Métho:DocInFile
    	/// </summary>
    	/// <param name="nDocID">de type entier</param>
    	/// <param name="nFileID">de type entier</param>
    	public bool DocInFile(int nDocID, int nFileID)
    	{
    		CClasseWDL.PrepareAppel();
    		CClasseWDL.AddParam(nDocID);
    		CClasseWDL.AddParam(nFileID);
    		return System.Convert.ToBoolean(m_clClasseWDL.AppelMethodeInstance("DocInFile",0));
    	}

    	/// <summary>
    	/// Métho:GetFoundInFile
    	/// </summary>
    	public int GetFoundInFile()
    	{
    		CClasseWDL.PrepareAppel();
    		return System.Convert.ToInt32(m_clClasseWDL.AppelMethodeInstance("GetFoundInFile",0));
    	}

    	/// <summary>
    	/// Métho:GetFoundInFileName
    	/// </summary>
    	public string GetFoundInFileName()
    	{
    		CClasseWDL.PrepareAppel();
    		return System.Convert.ToString(m_clClasseWDL.AppelMethodeInstance("GetFoundInFileName",0));
    	}

    	/// <summary>
    	/// Métho:Done
    	/// </summary>
    	public void Done()
    	{
    		CClasseWDL.PrepareAppel();
    		m_clClasseWDL.AppelMethodeInstance("Done",0);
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
