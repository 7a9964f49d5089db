/*
 * Names three access levels numbered 1 to 3, so the default value 0 matches no named member.
 */
namespace GarbeRen.DataIsolation.DTOs;
public enum AccessLevelDto
{
	Public = 1,
	Vendor = 2,
	Application = 3
}
