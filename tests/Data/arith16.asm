; Arithmetic with C, DC, Z, OV and N. Results go to 0x20 and up (access bank).
        list    p=18f4550
        #include <p18f4550.inc>
        config  WDT = OFF
        org     0
        movlw   0x7F
        addlw   0x01            ; 0x80: OV, N and DC set, C and Z clear
        movff   STATUS, 0x20    ; 0x1A
        movlw   0xFF
        movwf   0x21, A
        movlw   0x01
        addwf   0x21, F, A      ; 0x00 with C, DC and Z
        movff   STATUS, 0x22    ; 0x07
        movlw   0x10
        addwfc  0x21, F, A      ; 0x00 + 0x10 + C = 0x11
        movlw   0x05
        movwf   0x23, A
        movlw   0x07
        bsf     STATUS, C, A
        subwfb  0x23, F, A      ; 5 - 7 = 0xFE with a borrow: C clear, N set
        movff   STATUS, 0x24    ; 0x10
        movlw   0x01
        movwf   0x25, A
        negf    0x25, A         ; 0xFF
        movlw   0x03
        sublw   0x02            ; 2 - 3 = 0xFF
        movwf   0x26, A
        movlw   0x28
        addlw   0x19            ; 0x41 in BCD terms 28 + 19
        daw                     ; 0x47
        movwf   0x27, A
        movlw   0x0F
        movwf   0x28, A
        decf    0x28, F, A      ; 0x0E
        incf    0x28, W, A      ; W = 0x0F
        subwf   0x28, F, A      ; 0x0E - 0x0F = 0xFF
        comf    0x28, W, A      ; W = 0
        movwf   0x29, A
        movlw   0x81
        rlcf    WREG, W, A      ; with the C that SUBWF cleared: 0x02
        movwf   0x2A, A
        movlw   0x81
        rrncf   WREG, W, A      ; 0xC0
        movwf   0x2B, A
        goto    $
        end
