/* Shared by the parts of the device stand-in (see core.c and poom.c). */
#include <stdint.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_NOT_ENOUGH_MEMORY 8
#define ERROR_INVALID_PARAMETER 87
