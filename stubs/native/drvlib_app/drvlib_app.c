/* Stand-in for the notetaker's drvlib_app.dll: Get_DeviceID answers the unit's 16-byte device ID
 * (type 1, in a KUKDEVICE block after its five header fields; type 0 as the plain bytes). */
#include <stdint.h>
#include <string.h>

static const uint8_t id[16] = { 'P', 'R', 'O', 'N', 'T', 'O', '4', '0', 0, 0, 0, 0, 0, 0, 0, 1 };

int Get_DeviceID(int type, uint8_t *out)
{
    if (!out) return 0;
    if (type == 1) {
        uint32_t head[5] = { 20 + 16, 20, 16, 20, 0 };
        memcpy(out, head, sizeof head);
        memcpy(out + sizeof head, id, 16);
    } else memcpy(out, id, 16);
    return 1;
}
