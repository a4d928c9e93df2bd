
/*
 * Defines two origin values for creation: System is 0 and User is 1.
 */
namespace Evrolor.Common.PersonalAkte
{ 
	public enum CreatedOf
	{
		/// <summary>
		/// Zero makes System the default for any CreatedOf that is never assigned.
		/// </summary>
		System  = 0,
        User    = 1
	}
} //namespace
