/*
 * Declares one string query, which AdxAdmin.isAlive calls with CST_ADXDIR.
 */
using System;

namespace BeldeLix.Console.Comm.Client
{
    public interface IAdxdWhat
    {
        string AskWhat (String pstrVar);
    }
}
