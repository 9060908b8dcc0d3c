/*
 * Gives a random boolean, since Next(0,2) returns 0 or 1 with equal chance.
 */
using System;

namespace PandorasWallet
{
	public static class Extensions
	{
		public static bool NextBoolean(this Random rand)
		{
			var next = rand.Next(0,2);
			return next == 1;
		}
	}
}
