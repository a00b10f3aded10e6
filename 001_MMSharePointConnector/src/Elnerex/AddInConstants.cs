/*
 * Holds one shared DateTime constant, built once, with Kind Unspecified because no kind is passed.
 */
using System;
using System.Xml.Serialization;

namespace Elnerex
{
    public class AddInConstants
    {
        public static readonly DateTime MinimumTime = new DateTime(1970,1,2,0,0,0); 
    }
}
