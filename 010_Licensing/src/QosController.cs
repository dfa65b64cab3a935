/*
 * Forwards socket QoS settings to NSSystem only when a traffic type or flags are given, and
 * releases a nonzero QoS handle through NSSystem, resetting it afterward.
 */
using System.Net;
using System.Net.Sockets;
using nsoftware.Sys.Internal.Public;

namespace Licensing {
  internal sealed class QosController {
    public static void UpdateQos(Socket socket, Socket otherSocket, ref nint qosHandle, short trafficType, ref int flowId, int flags) {
      bool nothingToApply = trafficType == 0 && flags == 0;
      if (!nothingToApply) {
        NSSystem.UpdateQOS(socket, otherSocket, (EndPoint)null, ref qosHandle, trafficType, ref flowId, flags);
      }
    }

    public static void CloseQosHandle(ref nint qosHandle) {
      bool noHandle = qosHandle == 0;
      if (!noHandle) {
        NSSystem.QOSCloseHandle(qosHandle);
        // Zeroing the caller's handle makes a second close skip the native call.
        qosHandle = 0;
      }
    }
  }
}
