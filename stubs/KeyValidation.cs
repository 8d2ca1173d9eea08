// Stand-in for the maker's registration-key check, which this project does not have: it refuses
// every key, so saving with a registration id is refused; saving without one works.
namespace TorsaVo {
    public class KeyValidation {
        public bool IsOMRegistrationValid(string companyName, string registrationKey) {
            return false;
        }
    }
}
