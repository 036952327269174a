/* Stand-in for Windows's Simple MAPI (MAPI32.DLL), the mail client's interface, which isn't here.
   MAPISendMail writes out the message it receives (subject, body, recipients, attachment paths)
   to the file named by MAPI32_STUB_FILE, else to standard error, and returns success, as a mail
   client would once its compose window is shown. The layouts follow the callers' declarations:
   a ULONG is 32 bits. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>

typedef struct { uint32_t reserved, recipClass; const char *name, *address; uint32_t eidSize; void *entryId; } MapiRecipDesc;
typedef struct { uint32_t reserved, flags; int32_t position; const char *path, *name; void *fileType; } MapiFileDesc;
typedef struct {
    uint32_t reserved;
    const char *subject, *noteText, *messageType, *dateReceived, *conversationId;
    uint32_t flags;
    MapiRecipDesc *originator;
    uint32_t recipCount;
    MapiRecipDesc *recips;
    uint32_t fileCount;
    MapiFileDesc *files;
} MapiMessage;

#define SUCCESS_SUCCESS 0
#define MAPI_E_FAILURE 2

static const char *text(const char *s) { return s ? s : ""; }

uint32_t MAPISendMail(void *session, void *uiParam, const MapiMessage *message, uint32_t flags, uint32_t reserved)
{
    const char *path = getenv("MAPI32_STUB_FILE");
    FILE *out = path ? fopen(path, "w") : stderr;
    if (!out || !message) return MAPI_E_FAILURE;
    fprintf(out, "Flags: %u\nSubject: %s\nBody: %s\n", flags, text(message->subject), text(message->noteText));
    for (uint32_t i = 0; i < message->recipCount; i++)
        fprintf(out, "To: %s\n", text(message->recips[i].name));
    for (uint32_t i = 0; i < message->fileCount; i++)
        fprintf(out, "Attachment: %s\n", text(message->files[i].path));
    if (path) fclose(out);
    return SUCCESS_SUCCESS;
}
