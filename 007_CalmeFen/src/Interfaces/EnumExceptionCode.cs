/*
 * Numeric error codes 1 to 9; Error stores one and prints it as its integer.
 */
namespace CalmeFen.Interfaces
{
    public enum EnumExceptionCode
    {
        InstancedoesNotExits=1,
        InstanceAlreadyExits=2,
        UnespectedError=3,
        UnespectedInstanceError=4,
        ValueIsDuplicated=5,
        InvalidDataType=6,
        InvalidInstanceKey=7,
        NullKeyInvalid=8,
        UnspecifiedError = 9
    }
}
