/*
 * Exposes a class from DTSling.WDL to C#. Each call resets the call state, pushes any arguments,
 * then invokes the named method on the instance that the public constructor allocated.
 */
using WDAPIVariant;
using System.Runtime.InteropServices;

namespace WL
{
    [ComVisibleAttribute(false)]
    public	class	cListCopyDocs	:	WDClasse
    {
    	protected internal new static  int m_nIdentifier=-1;
    	static cListCopyDocs()
    	{
    		// The identifier stays -1 until this registration returns the value that
    		// AlloueInstance uses.
    		m_nIdentifier = CClasseWDL.nInitWDL("", "DTSling.WDL", 0, 9);
    	}

    	protected internal	CClasseWDL	m_clClasseWDL=new CClasseWDL();

    	protected internal cListCopyDocs(CClasseWDL clWDL)
    	{
    	}

    	public cListCopyDocs()
    	{
    		CClasseWDL.PrepareAppel();
    		m_clClasseWDL.AlloueInstance(m_nIdentifier, "cListCopyDocs");
    	}

    	/// <summary>
    	/// Métho:SetDocID
    	/// </summary>
    	/// <param name="nValue">de type entier long</param>
    	public void SetDocID( int nValue)
    	{
    		CClasseWDL.PrepareAppel();
    		// Arguments must be added after PrepareAppel and before the method is invoked.
    		CClasseWDL.AddParam(nValue);
    		m_clClasseWDL.AppelMethodeInstance("SetDocID",0);
    	}


    	/// <summary>
    	/// Métho:ShowCopyDocs
    	/// </summary>
    	public void ShowCopyDocs()
    	{
    		CClasseWDL.PrepareAppel();
    		m_clClasseWDL.AppelMethodeInstance("ShowCopyDocs",0);
    	}
    }


}
