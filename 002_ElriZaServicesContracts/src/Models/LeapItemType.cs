/*
 * Four item kinds with implicit values 0 to 3 in declaration order.
 */
namespace ElriZa.Services.Contracts.Models
{
	public enum LeapItemType
	{
		Email,
		Word,
		Appointment,
		Task
	}
}
