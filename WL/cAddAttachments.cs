/*
 * Wraps an object that lives in DTSling.WDL and forwards each call to it. The static constructor
 * runs nInitWDL once for the type and keeps the identifier it returns. The public constructor uses
 * that identifier to allocate an instance named cAddAttachments. Each method then reaches the
 * instance method of its own name through m_clClasseWDL. Every call follows the same order:
 * PrepareAppel, then AddParam for each argument in declaration order, then AppelMethodeInstance.
 * The result is converted with System.Convert.
 */
using WDAPIVariant;
using System.Runtime.InteropServices;

namespace WL
{
    [ComVisibleAttribute(false)]
    public	class	cAddAttachments	:	WDClasse
    {
    	protected internal new static  int m_nIdentifier=-1;
    	static cAddAttachments()
    	{
    		// m_nIdentifier is -1 only until this runs. The runtime runs it before any instance is
    		// built, so AlloueInstance always receives the value nInitWDL returned.
    		m_nIdentifier = CClasseWDL.nInitWDL("", "DTSling.WDL", 0, 9);
    	}

    	protected internal	CClasseWDL	m_clClasseWDL=new CClasseWDL();

    	protected internal cAddAttachments(CClasseWDL clWDL)
    	{
    	}

    	public cAddAttachments()
    	{
    		CClasseWDL.PrepareAppel();
    		m_clClasseWDL.AlloueInstance(m_nIdentifier, "cAddAttachments");
    	}

    	/// <summary>
    	/// Métho:SelectAttachments
    	/// </summary>
    	public void SelectAttachments()
    	{
    		CClasseWDL.PrepareAppel();
    		m_clClasseWDL.AppelMethodeInstance("SelectAttachments",0);
    	}

    	/// <summary>
    	/// Métho:AttachmentCount
    	/// </summary>
    	public int AttachmentCount()
    	{
    		CClasseWDL.PrepareAppel();
    		return System.Convert.ToInt32(m_clClasseWDL.AppelMethodeInstance("AttachmentCount",0));
    	}

    	/// <summary>
    	/// Métho:AttachmentFile
    	/// </summary>
    	/// <param name="nItem">de type entier</param>
    	public string AttachmentFile(int nItem)
    	{
    		CClasseWDL.PrepareAppel();
    		// The index goes across unchanged, so whatever numbering and range the instance method
    		// expects applies here as well.
    		CClasseWDL.AddParam(nItem);
    		return System.Convert.ToString(m_clClasseWDL.AppelMethodeInstance("AttachmentFile",0));
    	}

    	/// <summary>
    	/// Métho:AttachmentName
    	/// </summary>
    	/// <param name="nItem">de type entier</param>
    	public string AttachmentName(int nItem)
    	{
    		CClasseWDL.PrepareAppel();
    		CClasseWDL.AddParam(nItem);
    		return System.Convert.ToString(m_clClasseWDL.AppelMethodeInstance("AttachmentName",0));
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
