/*
 * Pairs a failure's message text with its captured stack trace, both as plain strings.
 */
namespace GarbeRen.DataIsolation.DTOs;

public class FailureMessageDto
{
    public string StackTrace { get; set; }
    public string Message { get; set; }
}
