/* Shared by the parts of the device stand-in: core.c (coredll), poom.c and pattern.c
 * (Pocket Outlook behind poomlib.dll). */
#include <stdint.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_NOT_ENOUGH_MEMORY 8
#define ERROR_INVALID_HANDLE 6
#define ERROR_INVALID_PARAMETER 87
#define DB_CEOID_CREATED 0x401
#define DB_CEOID_RECORD_DELETED 0x403
#define DB_CEOID_CHANGED 0x406

#define S_OK 0
#define E_FAIL ((int32_t)0x80004005)
#define E_INVALIDARG ((int32_t)0x80070057)
/* The OLE date Pocket Outlook stores for "no date". */
#define DATE_NONE 949998.0

/* Items are numbered as the library's ItemType; the other objects follow. */
enum {
    ITEM_APPOINTMENT = 1, ITEM_CONTACT = 2, ITEM_TASK = 3, ITEM_CITY = 102,
    K_APP = 200, K_FOLDER, K_ITEMS, K_INFRARED, K_PATTERN, K_RECIPIENTS, K_RECIPIENT,
    K_EXCEPTIONS, K_EXCEPTION, K_TIMEZONE
};

/* A property: an int ('i'), an OLE date ('d'), a UTF-16 string ('s') or i bytes ('b'). */
typedef struct {
    char *name;
    char type;
    int32_t i;
    double d;
    uint16_t *s;
} Prop;

typedef struct Obj {
    int kind, refs, folder, oid, dirty;
    Prop *props;
    int nprops;
    uint16_t **names; /* an appointment's recipients */
    int nnames;
    struct Obj *owner; /* the item a pattern, recipient list or occurrence belongs to */
    uint16_t *text;
    Prop *exc; /* an appointment's exceptions: original date (d), deleted (i) */
    int nexc;
    double original; /* an occurrence's original start */
} Obj;

void *LocalAlloc(int32_t flags, int32_t bytes);
void *LocalFree(void *mem);
void notify(Obj *o, int32_t type);
Obj *make(int kind);
Obj *addref(Obj *o);
int32_t PocketOutlook_ReleaseCOMPtr(Obj *o);
int32_t geti(Obj *o, const char *name);
double getd(Obj *o, const char *name);
int32_t puti(Obj *o, const char *name, int32_t v);
int32_t putd(Obj *o, const char *name, double v);
uint16_t *u16dup(const uint16_t *s);
uint16_t *u16from8(const char *s);
double ole_now(void);
int32_t item_save(Obj *o);
int32_t item_delete(Obj *o);
Obj *copy(Obj *o);
void add_exception(Obj *o, double original, int deleted);
