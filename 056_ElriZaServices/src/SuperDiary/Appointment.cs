namespace ElriZa.Services.SuperDiary
{
    /// <summary>
    /// An appointment as the SuperDiary API holds it: the same fields the appointment request sends.
    /// </summary>
    public class Appointment : SuperDiaryAppointmentRequest
    {
    }
}
