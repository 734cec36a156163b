/*
 * ValdaLor shares ValdaLorConveyancer's value 2; numbering restarts at 10, so LEAPWealth is 11.
 */
using System.Net.NetworkInformation;
using LOP.Core;
using Microsoft.Win32;

namespace RenteFen.Client.Common.Utils;

public enum FirmType
{
    Conveyancer,
    Solicitor,
    ValdaLorConveyancer,
    ValdaLor = ValdaLorConveyancer,
    GarsaRia,
    LEAPFamily = 10,
    LEAPWealth,
    LEAPFamilyCA = 13
}
