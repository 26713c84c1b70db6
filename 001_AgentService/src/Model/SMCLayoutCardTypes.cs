/*
 * Declares two internal subclasses of SMCLayoutCardType26 that add no members beyond empty
 * constructors.
 */
namespace Agent_Service.Model
{
    internal class SMCLayoutCardType37 : SMCLayoutCardType26
	{		
	    public SMCLayoutCardType37()
	    {
			
	    }
    }
	
	internal class SMCLayoutCardType38 : SMCLayoutCardType26
	{		
	    public SMCLayoutCardType38()
	    {
			
	    }
    }
}
