/*
 * Enums for SuperDiary items: importance, attachment format and type, and units for offsetting
 * critical dates, each numbered from 0.
 */
using System.IO;
using System.Xml.Serialization;


namespace ElriZa.Services.SuperDiary
{
    public enum Importance { Low = 0, Normal = 1, High = 2 };
    public enum AttachmentFormat { Original = 0, Pdf = 1 };
    public enum AttachmentType {File = 0, Correspondence = 1, FileUrl = 2, Appointment = 3 }
    public enum CriticalDateOffsetUnit { days = 0, businessdays = 1, weeks = 2, months = 3, years = 4 }
}
