/*
 * Stand-in for the Windows HID stack (hid.dll, setupapi.dll, kernel32.dll) and for the
 * USB cash drawers, loaded by Mono in place of those DLLs through USBMDDNETSUSN.dll.config.
 * It is not the Windows API: it holds only the members that the library calls.
 *
 * The folder named by HIDSTUB_DRAWERS holds one file per plugged-in drawer. The file's name
 * is the drawer's ID (1-255), its content the drawer's state, "open" or "closed". A file
 * named "<ID>.other" is another HID device, not a drawer, listed in that ID's place.
 * Reports are 3 bytes: input [0, status 1 open / 2 closed, ID]; output [0, 1, 0] opens.
 * Handles are small blocks that are never freed: Mono closes a SafeFileHandle itself.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <sys/timerfd.h>

#define PATH_FORMAT "\\\\?\\hid#vid_07c9&pid_0500#%d&0&0000#{4d1e55b2-f16f-11cf-88cb-001111000030}"
#define OTHER_FORMAT "\\\\?\\hid#intc816&col01#%d&0&0000#{4d1e55b2-f16f-11cf-88cb-001111000030}"
#define INVALID_HANDLE_VALUE ((void *)-1)

static const unsigned char hid_guid[16] = {
   0xb2, 0x55, 0x1e, 0x4d, 0x6f, 0xf1, 0xcf, 0x11, 0x88, 0xcb, 0x00, 0x11, 0x11, 0x00, 0x00, 0x30 };

typedef struct { int count; int ids[255]; } device_list;
typedef struct { int id; int last_status; volatile int cancelled; } drawer_handle;
typedef struct { unsigned int cbSize; unsigned char guid[16]; unsigned int flags; void *reserved; } interface_data;

static int drawer_file(int id, const char *suffix, char *name, size_t size)
{
   const char *folder = getenv("HIDSTUB_DRAWERS");

   if (folder == NULL || folder[0] == 0) return 0;
   snprintf(name, size, "%s/%d%s", folder, id, suffix);
   return 1;
}

/* 1 open, 2 closed, 0 unplugged, -1 while the file is being written */
static int drawer_status(int id)
{
   char name[4096], state[16] = "";
   FILE *f;

   if (!drawer_file(id, "", name, sizeof name) || (f = fopen(name, "r")) == NULL) return 0;
   if (fgets(state, sizeof state, f) == NULL) state[0] = 0;
   fclose(f);
   if (strncmp(state, "open", 4) == 0) return 1;
   return state[0] == 0 ? -1 : 2;
}

static int other_device(int id)
{
   char name[4096];

   return drawer_file(id, ".other", name, sizeof name) && access(name, F_OK) == 0;
}

static int input_report(drawer_handle *h, unsigned char *report)
{
   int status = drawer_status(h->id);

   if (status <= 0) return 0;
   report[0] = 0;
   report[1] = (unsigned char)status;
   report[2] = (unsigned char)h->id;
   h->last_status = status;
   return 1;
}

void HidD_GetHidGuid(unsigned char *guid)
{
   memcpy(guid, hid_guid, sizeof hid_guid);
}

int HidD_GetInputReport(drawer_handle *h, unsigned char *buffer, int length)
{
   return length >= 3 && input_report(h, buffer);
}

void *SetupDiGetClassDevs(const unsigned char *guid, const char *enumerator, void *parent, unsigned int flags)
{
   device_list *list = calloc(1, sizeof(device_list));
   int id;

   if (memcmp(guid, hid_guid, sizeof hid_guid) != 0) return list;
   for (id = 1; id <= 255; id++)		/* ascending ID order */
   {
      if (drawer_status(id) != 0) list->ids[list->count++] = id;
      else if (other_device(id)) list->ids[list->count++] = -id;
   }
   return list;
}

int SetupDiEnumDeviceInterfaces(device_list *list, void *info, const unsigned char *guid, unsigned int index, interface_data *data)
{
   if (index >= (unsigned int)list->count) return 0;
   memcpy(data->guid, guid, sizeof data->guid);
   data->reserved = (void *)(intptr_t)list->ids[index];
   return 1;
}

int SetupDiGetDeviceInterfaceDetail(device_list *list, interface_data *data, unsigned char *detail, unsigned int size,
                                    unsigned int *required, void *info)
{
   char path[128];
   int id = (int)(intptr_t)data->reserved;
   unsigned int needed = 4 + (unsigned int)snprintf(path, sizeof path, id > 0 ? PATH_FORMAT : OTHER_FORMAT, abs(id)) + 1;

   if (required != NULL) *required = needed;
   if (detail == NULL || size < needed) return 0;
   memcpy(detail + 4, path, needed - 4);		/* DevicePath follows the cbSize field */
   return 1;
}

int SetupDiDestroyDeviceInfoList(device_list *list)
{
   free(list);
   return 1;
}

void *CreateFile(const char *name, unsigned int access, unsigned int share, void *security, unsigned int disposition,
                 int flags, int template_file)
{
   char path[128];
   drawer_handle *h;
   int id;

   if (name == NULL || sscanf(name, "\\\\?\\hid#vid_07c9&pid_0500#%d&", &id) != 1) return INVALID_HANDLE_VALUE;
   snprintf(path, sizeof path, PATH_FORMAT, id);
   if (strcmp(name, path) != 0 || drawer_status(id) == 0) return INVALID_HANDLE_VALUE;
   /* a heap address, never a file descriptor: Mono's own close is handed this value */
   h = calloc(1, sizeof(drawer_handle));
   h->id = id;
   return h;
}

/*
 * The wait between two looks at the drawer is a read of a timer: the runtime's garbage collector
 * signals restart it, while the signal that ends a background thread at exit interrupts it.
 */
int ReadFile(drawer_handle *h, unsigned char *buffer, unsigned int length, unsigned int *bytes_read, void *overlapped)
{
   struct itimerspec tick = { { 0, 10000000 }, { 0, 10000000 } };		/* 10 ms */
   int timer = timerfd_create(CLOCK_MONOTONIC, 0);
   int status, result = 0;
   uint64_t expirations;

   timerfd_settime(timer, 0, &tick, NULL);
   while (!h->cancelled && length >= 3)
   {
      status = drawer_status(h->id);
      if (status == 0) break;		/* unplugged */
      if (status > 0 && status != h->last_status && input_report(h, buffer))
      {
         if (bytes_read != NULL) *bytes_read = 3;
         result = 1;
         break;
      }
      if (read(timer, &expirations, sizeof expirations) < 0) break;
   }
   close(timer);
   return result;
}

int WriteFile(drawer_handle *h, const unsigned char *buffer, unsigned int length, unsigned int *written, void *overlapped)
{
   char name[4096], temp[4100];
   FILE *f;

   if (length < 3 || buffer[1] != 1 || drawer_status(h->id) == 0) return 0;
   drawer_file(h->id, "", name, sizeof name);
   drawer_file(h->id, ".new", temp, sizeof temp);
   if ((f = fopen(temp, "w")) == NULL) return 0;
   fputs("open\n", f);
   fclose(f);
   rename(temp, name);		/* a reader never sees the file half written */
   if (written != NULL) *written = length;
   return 1;
}

int CancelIoEx(drawer_handle *h, void *overlapped)
{
   h->cancelled = 1;
   return 1;
}
