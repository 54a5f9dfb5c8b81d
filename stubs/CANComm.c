/*
 * Stand-in for the CAN board and its driver library CANComm (a device, not part of ZipLogs).
 * It exports every QD_ function that src/CANCOMM.vb declares and serves the CANopen objects of
 * the folder named by the environment variable CANCOMM_NODES: one subfolder per node number
 * (decimal), one file per object named <index>-<subindex> in hex (for example 1008-00), holding
 * the object's bytes. Without that folder the board does not initialise. Return codes are
 * CANCOMMReturnCode's values. Nothing on this bus sends PDOs or emergencies.
 * Build: gcc -shared -fPIC -o libCANComm.so CANComm.c
 */
#include <stdio.h>
#include <stdlib.h>
#include <sys/stat.h>
#include <sys/time.h>

enum { R_OK = 0, R_EMPTY = 8, R_NO_NODE = 9, R_ABORT = 10, R_NOTFOUND = 21 };

#define SDO_MAX_BYTES 256
#define SDO_ABORT_OBJECT_MISSING 0x06020000u
/* Seconds from QdCan's QD_TIME_ORIGIN (30 Dec 1899) to the Unix epoch. */
#define SECONDS_ORIGIN_TO_EPOCH 2209161600.0

typedef void (*event_callback)(unsigned short board_handle);
static event_callback callbacks[4];

static int is_folder(const char *path)
{
    struct stat st;
    return path != NULL && stat(path, &st) == 0 && S_ISDIR(st.st_mode);
}

static void node_path(char *buf, size_t size, unsigned char node)
{
    snprintf(buf, size, "%s/%u", getenv("CANCOMM_NODES"), node);
}

static short node_answers(unsigned char node)
{
    char path[4096];
    node_path(path, sizeof path, node);
    return is_folder(path) ? R_OK : R_NO_NODE;
}

static void set_abort(unsigned char *abort_code, unsigned int code)
{
    for (int i = 0; i < 4; i++) abort_code[i] = (unsigned char)(code >> (8 * i));
}

/* Opens an object's file for an SDO access; a missing object answers with the SDO abort code. */
static short open_object(unsigned char node, unsigned short index, unsigned char sub, const char *mode,
                         unsigned char *abort_code, FILE **f)
{
    char path[4096];
    if (node_answers(node) != R_OK) return R_NO_NODE;
    snprintf(path, sizeof path, "%s/%u/%04X-%02X", getenv("CANCOMM_NODES"), node, index, sub);
    *f = fopen(path, mode);
    set_abort(abort_code, *f == NULL ? SDO_ABORT_OBJECT_MISSING : 0);
    return *f == NULL ? R_ABORT : R_OK;
}

short QD_InitBoard(unsigned short *index, unsigned short board_type, unsigned short channel,
                   unsigned short baud_rate, unsigned short flags)
{
    if (!is_folder(getenv("CANCOMM_NODES"))) return R_NOTFOUND;
    *index = 1;
    return R_OK;
}

short QD_InitInterface(unsigned short board_handle, unsigned short interface_type, unsigned short flags)
{
    return R_OK;
}

short QD_AddNode(unsigned short board_handle, unsigned char node, unsigned short device_profile,
                 unsigned short device_type, unsigned short guard_time, unsigned short life_time_factor)
{
    return node_answers(node);
}

short QD_SearchNode(unsigned short board_handle, unsigned char node)
{
    return node_answers(node);
}

short QD_SetPreOperational(unsigned short board_handle, unsigned char node)
{
    return node_answers(node);
}

short QD_SetOperational(unsigned short board_handle, unsigned char node)
{
    return node_answers(node);
}

short QD_CreatePDO(unsigned short board_handle, unsigned char node, unsigned char pdo_number, int pdo_type,
                   int mode, unsigned short length, unsigned short prio, unsigned short cop_id,
                   unsigned short inhibit_time)
{
    return node_answers(node);
}

short QD_ReadSDO(unsigned short board_handle, unsigned char node, unsigned char sdo_num, unsigned short index,
                 unsigned char sub, int *number_of_bytes, unsigned char *data, unsigned char *abort_code)
{
    FILE *f;
    short result = open_object(node, index, sub, "rb", abort_code, &f);
    *number_of_bytes = 0;
    if (result != R_OK) return result;
    *number_of_bytes = (int)fread(data, 1, SDO_MAX_BYTES, f);
    fclose(f);
    return R_OK;
}

short QD_WriteSDO(unsigned short board_handle, unsigned char node, unsigned char sdo_num, unsigned short index,
                  unsigned char sub, int number_of_bytes, const unsigned char *data, unsigned char *abort_code)
{
    FILE *f;
    short result = open_object(node, index, sub, "wb", abort_code, &f);
    if (result != R_OK) return result;
    fwrite(data, 1, (size_t)number_of_bytes, f);
    fclose(f);
    return R_OK;
}

short QD_DefineCallbacks(unsigned short board_handle, event_callback rx_pdo, event_callback emergency,
                         event_callback net_event, event_callback synch)
{
    callbacks[0] = rx_pdo;
    callbacks[1] = emergency;
    callbacks[2] = net_event;
    callbacks[3] = synch;
    return R_OK;
}

short QD_ReadPDOEx(unsigned short board_handle, unsigned char *node, unsigned char *pdo_num,
                   unsigned short *length, unsigned char *data, double *time_stamp)
{
    return R_EMPTY;
}

short QD_GetEmergencyObj(unsigned short board_handle, unsigned char *node, unsigned short *dlc,
                         unsigned char *error_register, unsigned char *data)
{
    return R_EMPTY;
}

double QD_TimeStamp(void)
{
    struct timeval now;
    gettimeofday(&now, NULL);
    return SECONDS_ORIGIN_TO_EPOCH + now.tv_sec + now.tv_usec / 1e6;
}
